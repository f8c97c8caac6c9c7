' Stand-in for part of the Revit API (element collectors, filters, copy and rotate), written for this
' project from the add-in's calls; it is not Revit's code.
Namespace Autodesk.Revit.DB

    Public MustInherit Class ElementFilter
        Friend MustOverride Function Passes(e As Element) As Boolean
    End Class

    ' The element's class is the given class or derives from it.
    Public Class ElementClassFilter
        Inherits ElementFilter
        Private ReadOnly _type As Type
        Public Sub New(type As Type)
            _type = type
        End Sub
        Friend Overrides Function Passes(e As Element) As Boolean
            Return _type.IsInstanceOfType(e)
        End Function
    End Class

    ' Instances and types of the category.
    Public Class ElementCategoryFilter
        Inherits ElementFilter
        Private ReadOnly _cat As BuiltInCategory
        Public Sub New(category As BuiltInCategory)
            _cat = category
        End Sub
        Friend Overrides Function Passes(e As Element) As Boolean
            Return e.Category IsNot Nothing AndAlso e.Category.BuiltInCategory = _cat
        End Function
    End Class

    ' Filters add up: each call narrows this collector and returns it. It is evaluated anew each time it is read.
    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)
        Private ReadOnly _doc As Document
        Private ReadOnly _tests As New List(Of Func(Of Element, Boolean))

        Public Sub New(document As Document)
            _doc = document
        End Sub

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            _tests.Add(AddressOf filter.Passes)
            Return Me
        End Function
        Public Function OfClass(type As Type) As FilteredElementCollector
            Return WherePasses(New ElementClassFilter(type))
        End Function
        Public Function OfCategory(category As BuiltInCategory) As FilteredElementCollector
            Return WherePasses(New ElementCategoryFilter(category))
        End Function
        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            _tests.Add(Function(e) Not TypeOf e Is ElementType)
            Return Me
        End Function

        Public Function ToElements() As IList(Of Element)
            If _tests.Count = 0 Then Throw New InvalidOperationException("The collector has no filter applied.")
            Return _doc.Items.Values.Where(Function(e) _tests.All(Function(t) t(e))).ToList()
        End Function
        Public Function ToElementIds() As ICollection(Of ElementId)
            Return ToElements().Select(Function(e) e.Id).ToList()
        End Function
        Public Function GetElementIterator() As FilteredElementIterator
            Return New FilteredElementIterator(ToElements())
        End Function
        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return ToElements().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class FilteredElementIterator
        Implements IEnumerator(Of Element)
        Private ReadOnly _items As IList(Of Element)
        Private _pos As Integer = -1
        Friend Sub New(items As IList(Of Element))
            _items = items
        End Sub
        Public Function MoveNext() As Boolean Implements Collections.IEnumerator.MoveNext
            _pos = Math.Min(_pos + 1, _items.Count)
            Return _pos < _items.Count
        End Function
        Public Sub Reset() Implements Collections.IEnumerator.Reset
            _pos = -1
        End Sub
        Public ReadOnly Property Current As Element Implements IEnumerator(Of Element).Current
            Get
                Return If(_pos >= 0 AndAlso _pos < _items.Count, _items(_pos), Nothing)
            End Get
        End Property
        Private ReadOnly Property Current1 As Object Implements Collections.IEnumerator.Current
            Get
                Return Current
            End Get
        End Property
        ''' <summary>
        ''' Does nothing in this stub; Revit's iterator releases its native resources on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ElementTransformUtils
        ' Copies the element moved by translation; a copied level is raised by translation.Z and gets a new name.
        Public Shared Function CopyElement(document As Document, elementToCopy As ElementId, translation As XYZ) As ICollection(Of ElementId)
            Dim e = document.GetElement(elementToCopy)
            If e Is Nothing Then Throw New ArgumentException("The element is not in the document.")
            ' Only the element itself is copied, and only its id is returned. Revit's CopyElement
            ' may also create copies of dependent elements and returns their ids as well.
            Dim c = e.CopyAs(If(TypeOf e Is Level, Level.FreeName(document), e.Name))
            c.MoveBy(Function(p) p + translation, translation)
            Return New List(Of ElementId) From {c.Id}
        End Function

        ' Turns the element about the axis by angle (radians, right-handed about the axis direction).
        Public Shared Sub RotateElement(document As Document, elementId As ElementId, axis As Line, angle As Double)
            Dim e = document.GetElement(elementId)
            If e Is Nothing Then Throw New ArgumentException("The element is not in the document.")
            Dim o = axis.Origin, k = axis.Direction, cos = Math.Cos(angle), sin = Math.Sin(angle)
            e.MoveBy(Function(p)
                         Dim v = p - o
                         Return o + cos * v + sin * k.CrossProduct(v) + ((1 - cos) * k.DotProduct(v)) * k
                     End Function, Nothing)
            Dim lp = TryCast(e.Location, LocationPoint)
            If lp IsNot Nothing Then lp.Turn(angle * Math.Sign(k.Z))
        End Sub
    End Class

End Namespace
