' Stand-in for part of the Revit API (analytical elements, loads, load cases), written for this project
' from the add-in's calls; it is not Revit's code. Forces and lengths are stored exactly as given.
Namespace Autodesk.Revit.DB.[Structure]

    Public Class AnalyticalElement
        Inherits Element
        Friend Sub New(doc As Document, cat As BuiltInCategory)
            MyBase.New(doc, cat, Nothing)
            Props("StructuralRole") = AnalyticalStructuralRole.StructuralRoleUnset
            Props("MaterialId") = ElementId.InvalidElementId
        End Sub

        Public Property StructuralRole As AnalyticalStructuralRole
            Get
                Return GetV("StructuralRole")
            End Get
            Set(value As AnalyticalStructuralRole)
                SetV("StructuralRole", value)
            End Set
        End Property

        Public Property MaterialId As ElementId
            Get
                Return GetV("MaterialId")
            End Get
            Set(value As ElementId)
                ' Like the other checks in these stubs, this throws System.ArgumentException.
                ' Revit reports such failures with its own
                ' Autodesk.Revit.Exceptions.ArgumentException, which a Catch of
                ' System.ArgumentException does not catch.
                If value <> ElementId.InvalidElementId AndAlso Not TypeOf Document.GetElement(value) Is Material Then Throw New ArgumentException("The id is not a material.")
                SetV("MaterialId", value)
            End Set
        End Property
    End Class

    Public Class AnalyticalSurfaceBase
        Inherits AnalyticalElement
        Private ReadOnly _contour As CurveLoop
        Friend Sub New(doc As Document, cat As BuiltInCategory, contour As CurveLoop)
            MyBase.New(doc, cat)
            If contour Is Nothing OrElse contour.IsOpen() Then Throw New ArgumentException("The contour must be a closed loop.")
            _contour = contour.Copy()
        End Sub

        Public Function GetOuterContour() As CurveLoop
            Return _contour.Copy()
        End Function
    End Class

    Public Class AnalyticalPanel
        Inherits AnalyticalSurfaceBase
        Private Sub New(doc As Document, contour As CurveLoop)
            MyBase.New(doc, BuiltInCategory.OST_AnalyticalPanel, contour)
            Props("Thickness") = 0.0
        End Sub

        Public Shared Function Create(document As Document, curveLoop As CurveLoop) As AnalyticalPanel
            Return document.Add(New AnalyticalPanel(document, curveLoop))
        End Function

        Public Property Thickness As Double
            Get
                Return GetV("Thickness")
            End Get
            Set(value As Double)
                SetV("Thickness", value)
            End Set
        End Property

        Public Function GetAnalyticalOpeningsIds() As ISet(Of ElementId)
            Return New HashSet(Of ElementId)(Document.Items.Values.OfType(Of AnalyticalOpening)().Where(Function(o) o.PanelId = Id).Select(Function(o) o.Id))
        End Function
    End Class

    Public Class AnalyticalOpening
        Inherits AnalyticalSurfaceBase
        Public ReadOnly Property PanelId As ElementId
        Private Sub New(doc As Document, contour As CurveLoop, panel As ElementId)
            MyBase.New(doc, BuiltInCategory.OST_AnalyticalOpening, contour)
            PanelId = panel
        End Sub

        Public Shared Function Create(document As Document, curveLoop As CurveLoop, panelId As ElementId) As AnalyticalOpening
            If Not TypeOf document.GetElement(panelId) Is AnalyticalPanel Then Throw New ArgumentException("panelId is not an analytical panel.")
            Return document.Add(New AnalyticalOpening(document, curveLoop, panelId))
        End Function

        Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return id = PanelId
        End Function
    End Class

    Public Class AnalyticalMember
        Inherits AnalyticalElement
        Private ReadOnly _curve As Curve
        Private Sub New(doc As Document, c As Curve)
            MyBase.New(doc, BuiltInCategory.OST_AnalyticalMember)
            _curve = c
            Props("SectionTypeId") = ElementId.InvalidElementId
            Props("CrossSectionRotation") = 0.0
        End Sub

        Public Shared Function Create(document As Document, curve As Curve) As AnalyticalMember
            If curve Is Nothing OrElse Not curve.IsBound Then Throw New ArgumentException("The curve must be bound.")
            Return document.Add(New AnalyticalMember(document, curve))
        End Function

        Public Function GetCurve() As Curve
            Return _curve
        End Function

        Public Property SectionTypeId As ElementId
            Get
                Return GetV("SectionTypeId")
            End Get
            Set(value As ElementId)
                If Not TypeOf Document.GetElement(value) Is FamilySymbol Then Throw New ArgumentException("The id is not a family symbol.")
                SetV("SectionTypeId", value)
            End Set
        End Property

        ' Radians.
        Public Property CrossSectionRotation As Double
            Get
                Return GetV("CrossSectionRotation")
            End Get
            Set(value As Double)
                SetV("CrossSectionRotation", value)
            End Set
        End Property
    End Class

    ' One per document: pairs of analytical and physical element ids.
    Public Class AnalyticalToPhysicalAssociationManager
        Private ReadOnly _doc As Document
        Private ReadOnly _pairs As New Dictionary(Of ElementId, ElementId)   ' analytical -> physical

        Private Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Shared Function GetAnalyticalToPhysicalAssociationManager(doc As Document) As AnalyticalToPhysicalAssociationManager
            If doc.Assoc Is Nothing Then doc.Assoc = New AnalyticalToPhysicalAssociationManager(doc)
            Return doc.Assoc
        End Function

        Public Sub AddAssociation(analyticalElementId As ElementId, physicalElementId As ElementId)
            If _doc.GetElement(analyticalElementId) Is Nothing OrElse _doc.GetElement(physicalElementId) Is Nothing Then Throw New ArgumentException("Both elements must be in the document.")
            [Set](analyticalElementId, physicalElementId)
        End Sub

        ' The element associated with the given one (either side), or InvalidElementId.
        Public Function GetAssociatedElementId(elementId As ElementId) As ElementId
            If _pairs.ContainsKey(elementId) Then Return _pairs(elementId)
            Dim a = _pairs.FirstOrDefault(Function(kv) kv.Value = elementId).Key
            Return If(a, ElementId.InvalidElementId)
        End Function

        Friend Sub Forget(id As ElementId)
            For Each kv In _pairs.Where(Function(p) p.Key = id OrElse p.Value = id).ToList()
                [Set](kv.Key, Nothing)
            Next
        End Sub

        Private Sub [Set](a As ElementId, p As ElementId)
            Dim old As ElementId = Nothing
            _pairs.TryGetValue(a, old)
            _doc.Record(Sub() If old Is Nothing Then _pairs.Remove(a) Else _pairs(a) = old)
            If p Is Nothing Then _pairs.Remove(a) Else _pairs(a) = p
        End Sub
    End Class

    Public Class LoadNature
        Inherits Element
        Private Sub New(doc As Document, name As String)
            MyBase.New(doc, BuiltInCategory.OST_LoadCases, name)
        End Sub
        Public Shared Function Create(document As Document, name As String) As LoadNature
            Return document.Add(New LoadNature(document, name))
        End Function
        Friend Overrides Function NameScope() As String
            Return "LoadNature"
        End Function
    End Class

    Public Class LoadCase
        Inherits Element
        Public ReadOnly Property NatureId As ElementId
        Public ReadOnly Property LoadCaseCategory As LoadCaseCategory

        Private Sub New(doc As Document, name As String, nature As ElementId, cat As LoadCaseCategory)
            MyBase.New(doc, BuiltInCategory.OST_LoadCases, name)
            NatureId = nature : LoadCaseCategory = cat
        End Sub

        Public Shared Function Create(document As Document, name As String, natureId As ElementId, loadCaseCategory As LoadCaseCategory) As LoadCase
            If Not TypeOf document.GetElement(natureId) Is LoadNature Then Throw New ArgumentException("natureId is not a load nature.")
            Return document.Add(New LoadCase(document, name, natureId, loadCaseCategory))
        End Function
        Friend Overrides Function NameScope() As String
            Return "LoadCase"
        End Function
    End Class

    Public Class LoadCombination
        Inherits Element
        Public ReadOnly Property Type As LoadCombinationType
        Public ReadOnly Property State As LoadCombinationState

        Private Sub New(doc As Document, name As String, t As LoadCombinationType, s As LoadCombinationState)
            MyBase.New(doc, BuiltInCategory.OST_LoadCases, name)
            Type = t : State = s
        End Sub

        Public Shared Function Create(document As Document, name As String, type As LoadCombinationType, state As LoadCombinationState) As LoadCombination
            Return document.Add(New LoadCombination(document, name, type, state))
        End Function
        Friend Overrides Function NameScope() As String
            Return "LoadCombination"
        End Function
    End Class

    Public Class LineLoadType
        Inherits ElementType
        Friend Sub New(doc As Document, name As String)
            MyBase.New(doc, BuiltInCategory.OST_LineLoads, name, "Line Load")
        End Sub
    End Class

    Public Class PointLoadType
        Inherits ElementType
        Friend Sub New(doc As Document, name As String)
            MyBase.New(doc, BuiltInCategory.OST_PointLoads, name, "Point Load")
        End Sub
    End Class

    Public Class AreaLoadType
        Inherits ElementType
        Friend Sub New(doc As Document, name As String)
            MyBase.New(doc, BuiltInCategory.OST_AreaLoads, name, "Area Load")
        End Sub
    End Class

    Public Class LoadBase
        Inherits Element
        Public ReadOnly Property HostElementId As ElementId

        Friend Sub New(doc As Document, cat As BuiltInCategory, host As ElementId, type As ElementType)
            ' A symbol of Nothing leaves the load with no type id here. In Revit, passing null as
            ' the symbol to PointLoad, LineLoad or AreaLoad Create gives the load the default load
            ' type.
            MyBase.New(doc, cat, Nothing, Nothing, type?.Id)
            If Not TypeOf doc.GetElement(host) Is AnalyticalElement Then Throw New ArgumentException("The host is not an analytical element.")
            HostElementId = host
            Props("LoadCaseId") = ElementId.InvalidElementId
        End Sub

        Public Property LoadCaseId As ElementId
            Get
                Return GetV("LoadCaseId")
            End Get
            Set(value As ElementId)
                If Not TypeOf Document.GetElement(value) Is LoadCase Then Throw New ArgumentException("The id is not a load case.")
                SetV("LoadCaseId", value)
            End Set
        End Property

        Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return id = HostElementId OrElse MyBase.DependsOn(id)
        End Function
    End Class

    Public Class LineLoad
        Inherits LoadBase
        Public ReadOnly Property StartPoint As XYZ
        Public ReadOnly Property EndPoint As XYZ
        Public ReadOnly Property ForceVector1 As XYZ
        Public ReadOnly Property MomentVector1 As XYZ

        Private Sub New(doc As Document, host As ElementId, c As Curve, f As XYZ, m As XYZ, t As LineLoadType)
            MyBase.New(doc, BuiltInCategory.OST_LineLoads, host, t)
            StartPoint = c.GetEndPoint(0) : EndPoint = c.GetEndPoint(1) : ForceVector1 = f : MomentVector1 = m
        End Sub

        Public Shared Function Create(document As Document, hostElemId As ElementId, curve As Curve, forceVector As XYZ, momentVector As XYZ, symbol As LineLoadType) As LineLoad
            Return document.Add(New LineLoad(document, hostElemId, curve, forceVector, momentVector, symbol))
        End Function
    End Class

    Public Class PointLoad
        Inherits LoadBase
        Public ReadOnly Property Point As XYZ
        Public ReadOnly Property ForceVector As XYZ
        Public ReadOnly Property MomentVector As XYZ

        Private Sub New(doc As Document, host As ElementId, p As XYZ, f As XYZ, m As XYZ, t As PointLoadType)
            MyBase.New(doc, BuiltInCategory.OST_PointLoads, host, t)
            Point = p : ForceVector = f : MomentVector = m
        End Sub

        Public Shared Function Create(document As Document, hostElemId As ElementId, point As XYZ, forceVector As XYZ, momentVector As XYZ, symbol As PointLoadType) As PointLoad
            Return document.Add(New PointLoad(document, hostElemId, point, forceVector, momentVector, symbol))
        End Function
    End Class

    Public Class AreaLoad
        Inherits LoadBase
        Private ReadOnly _loops As List(Of CurveLoop)
        Public ReadOnly Property ForceVector1 As XYZ

        Private Sub New(doc As Document, host As ElementId, loops As IList(Of CurveLoop), f As XYZ, t As AreaLoadType)
            MyBase.New(doc, BuiltInCategory.OST_AreaLoads, host, t)
            If loops Is Nothing Then loops = {DirectCast(doc.GetElement(host), AnalyticalSurfaceBase).GetOuterContour()}
            If loops.Count = 0 OrElse loops.Any(Function(l) l.IsOpen()) Then Throw New ArgumentException("The loops must be closed.")
            _loops = loops.Select(Function(l) l.Copy()).ToList()
            ForceVector1 = f
        End Sub

        Public Shared Function Create(document As Document, hostElemId As ElementId, loops As IList(Of CurveLoop), forceVector As XYZ, symbol As AreaLoadType) As AreaLoad
            If loops Is Nothing Then Throw New ArgumentNullException(NameOf(loops))
            Return document.Add(New AreaLoad(document, hostElemId, loops, forceVector, symbol))
        End Function

        ' Whole-panel load: its loop is the host panel's outer contour.
        Public Shared Function Create(document As Document, hostElemId As ElementId, forceVector As XYZ, symbol As AreaLoadType) As AreaLoad
            If Not TypeOf document.GetElement(hostElemId) Is AnalyticalPanel Then Throw New ArgumentException("The host is not an analytical panel.")
            Return document.Add(New AreaLoad(document, hostElemId, Nothing, forceVector, symbol))
        End Function

        Public Function GetLoops() As IList(Of CurveLoop)
            Return _loops.Select(Function(l) l.Copy()).ToList()
        End Function
    End Class

    Public Class StructuralInstanceUsageFilter
        Inherits ElementFilter
        Private ReadOnly _usage As StructuralInstanceUsage
        Public Sub New(structuralUsage As StructuralInstanceUsage)
            _usage = structuralUsage
        End Sub
        Friend Overrides Function Passes(e As Element) As Boolean
            Return TypeOf e Is FamilyInstance AndAlso DirectCast(e, FamilyInstance).StructuralUsage = _usage
        End Function
    End Class

End Namespace
