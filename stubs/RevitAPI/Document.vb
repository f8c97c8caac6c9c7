' Stand-in for part of the Revit API (ids, the in-memory document, transactions), written for this
' project from the add-in's calls; it is not Revit's code.
Namespace Autodesk.Revit.DB

    Public Class ElementId
        Public ReadOnly Property Value As Long
        Public Shared ReadOnly Property InvalidElementId As New ElementId(-1L)

        Public Sub New(id As Long)
            Value = id
        End Sub
        Public Sub New(id As Integer)
            Value = id
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, ElementId)
            Return o IsNot Nothing AndAlso o.Value = Value
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Value.GetHashCode()
        End Function
        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function
        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            Return If(a Is Nothing, b Is Nothing, a.Equals(b))
        End Operator
        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not a = b
        End Operator
    End Class

    ' Handed to IExternalCommand.Execute; the add-in never uses it.
    Public Class ElementSet
    End Class

    ' The add-in only imports this class's (shared) members; it uses none.
    Public Class SpatialElementBoundaryOptions
    End Class

    Public Class Document
        Friend ReadOnly Items As New SortedDictionary(Of Long, Element)
        Friend Undo As List(Of Action)                 ' undo steps of the open transaction, else Nothing
        Friend Assoc As AnalyticalToPhysicalAssociationManager
        Private _nextId As Long = 100

        ' Stand-in only: Revit sets PathName when a document is saved or opened; here the host or a test sets it.
        Public Property PathName As String = ""
        Public ReadOnly Property Create As Creation.Document

        Friend Sub New()
            Create = New Creation.Document(Me)
        End Sub

        Public Function GetElement(id As ElementId) As Element
            Dim e As Element = Nothing
            If id IsNot Nothing Then Items.TryGetValue(id.Value, e)
            Return e
        End Function

        Public Function Delete(elementId As ElementId) As ICollection(Of ElementId)
            Return Delete(New List(Of ElementId) From {elementId})
        End Function

        ' Deletes the batch with everything that depends on it; when one id is not in the document nothing is deleted.
        Public Function Delete(elementIds As ICollection(Of ElementId)) As ICollection(Of ElementId)
            For Each id In elementIds
                If GetElement(id) Is Nothing Then Throw New ArgumentException("Element " & If(id?.ToString(), "Nothing") & " is not in the document.")
            Next
            Dim gone As New List(Of ElementId)
            For Each id In elementIds
                If Items.ContainsKey(id.Value) Then Remove(Items(id.Value), gone)
            Next
            Return gone
        End Function

        Private Sub Remove(e As Element, gone As List(Of ElementId))
            Items.Remove(e.Id.Value)
            gone.Add(e.Id)
            Record(Sub() Items(e.Id.Value) = e)
            If Assoc IsNot Nothing Then Assoc.Forget(e.Id)
            For Each d In Items.Values.Where(Function(x) x.DependsOn(e.Id)).ToList()
                If Items.ContainsKey(d.Id.Value) Then Remove(d, gone)
            Next
        End Sub

        ' Nothing to recompute: every value is stored as given.
        Public Sub Regenerate()
        End Sub

        ' The stand-in cannot read family (.rfa) files, so nothing is loaded.
        Public Function LoadFamilySymbol(filename As String, symbolName As String) As Boolean
            If Not IO.File.Exists(filename) Then Throw New IO.FileNotFoundException("Family file not found.", filename)
            Return False
        End Function

        Friend Function NewId() As ElementId
            _nextId += 1
            Return New ElementId(_nextId)
        End Function

        ' Adds a new element (after checking that its name is free) so that RollBack removes it again.
        Friend Function Add(Of T As Element)(e As T) As T
            CheckName(e, e.Name)
            Items(e.Id.Value) = e
            Record(Sub() Items.Remove(e.Id.Value))
            Return e
        End Function

        Friend Sub CheckName(e As Element, name As String)
            Dim scope = e.NameScope
            If scope Is Nothing Then Return
            If Items.Values.Any(Function(o) o IsNot e AndAlso o.NameScope = scope AndAlso o.Name = name) Then
                Throw New ArgumentException("The name """ & name & """ is already in use.")
            End If
        End Sub

        Friend Sub Record(undoStep As Action)
            If Undo IsNot Nothing Then Undo.Add(undoStep)
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly _doc As Document
        Private _status As TransactionStatus = TransactionStatus.Uninitialized

        Public Sub New(document As Document, name As String)
            _doc = document
        End Sub

        Public Function Start() As TransactionStatus
            If _status = TransactionStatus.Started OrElse _doc.Undo IsNot Nothing Then Throw New InvalidOperationException("A transaction is already open.")
            _doc.Undo = New List(Of Action)
            _status = TransactionStatus.Started
            Return _status
        End Function

        Public Function Commit() As TransactionStatus
            If _status <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            _doc.Undo = Nothing
            _status = TransactionStatus.Committed
            Return _status
        End Function

        Public Function RollBack() As TransactionStatus
            If _status <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            Dim steps = _doc.Undo
            _doc.Undo = Nothing
            For i = steps.Count - 1 To 0 Step -1
                steps(i)()
            Next
            _status = TransactionStatus.RolledBack
            Return _status
        End Function

        Public Function GetStatus() As TransactionStatus
            Return _status
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _status = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

End Namespace
