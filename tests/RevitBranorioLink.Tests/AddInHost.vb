Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading
Imports Autodesk.Revit.UI

' Every test runs one at a time on one UI thread, as the add-in's forms and module state expect.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does Revit's part for the tests: runs the add-in's command on a new document and, while its form
''' is open, the test's own steps. Windows that open meanwhile (message boxes, file dialogs) are
''' answered and their texts kept.
''' </summary>
Public Module AddInHost
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private ReadOnly UiThread As Thread = StartUiThread()

    ''' <summary>Texts of the message boxes shown during the last Run.</summary>
    Public Messages As New List(Of String)
    ''' <summary>How file dialogs are answered: the file to open, or Nothing for Cancel.</summary>
    Public FileToPick As String
    ''' <summary>How a Yes/No question is answered.</summary>
    Public Answer As DialogResult = DialogResult.Yes

    Private Function StartUiThread() As Thread
        Dim t As New Thread(Sub()
                                For Each a In Work.GetConsumingEnumerable()
                                    a()
                                Next
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    Private ReadOnly RevitApp As New Autodesk.Revit.ApplicationServices.Application()

    Public Function NewDocument() As Document
        Return RevitApp.NewProjectDocument(UnitSystem.Metric)
    End Function

    Public Function DataFile(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", name)
    End Function

    ''' <summary>
    ''' Starts the add-in on doc as the host does (Command.Execute), runs steps once its form is
    ''' open, then closes the form. Returns what Execute returned.
    ''' </summary>
    Public Function Run(doc As Document, steps As Action) As Result
        Dim result As Result
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEventSlim()
        Work.Add(Sub()
                     ' Each run starts as a freshly loaded add-in: no model read, no status text.
                     Messages.Clear()
                     MakeZero()
                     Form1.RichTextBox1.Text = ""
                     Dim dialogs As New System.Windows.Forms.Timer With {.Interval = 50}
                     Dim start As New System.Windows.Forms.Timer With {.Interval = 50}
                     AddHandler dialogs.Tick, Sub() AnswerDialogs()
                     AddHandler start.Tick, Sub()
                                                If Not Form1.Visible Then Return
                                                start.Stop()
                                                Try
                                                    steps()
                                                Catch ex As Exception
                                                    failure = ex
                                                End Try
                                                Form1.Close()
                                            End Sub
                     Try
                         dialogs.Start() : start.Start()
                         Dim uiApp As New UIApplication(RevitApp) With {.ActiveUIDocument = New UIDocument(doc)}
                         result = New Command().Execute(New ExternalCommandData(uiApp), "", New ElementSet())
                     Catch ex As Exception
                         failure = ex
                     Finally
                         dialogs.Dispose() : start.Dispose()
                         done.Set()
                     End Try
                 End Sub)
        done.Wait()
        If failure IsNot Nothing Then Throw New TargetInvocationException(failure)
        Return result
    End Function

    Private Sub AnswerDialogs()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f Is Form1 OrElse Not f.Visible Then Continue For
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Messages.Add(CStr(text.GetValue(f)))
                f.DialogResult = Answer
                f.Close()
            ElseIf FileToPick Is Nothing Then
                f.DialogResult = DialogResult.Cancel
                f.Close()
            Else
                ' A file dialog: type the file's path into its name box and press Open, as a user does.
                Dim all = Descendants(f)
                all.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileToPick
                FileToPick = Nothing
                all.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clicks "Start Import" with the Legacy box set as given; the file dialog opens file (a name
    ''' under Data, or Nothing to cancel it).
    ''' </summary>
    Public Sub StartImport(file As String, legacy As Boolean)
        Form1.LegacyCheckbox.Checked = legacy
        FileToPick = If(file Is Nothing OrElse Path.IsPathRooted(file), file, DataFile(file))
        Form1.ImportRCBButton.PerformClick()
    End Sub

    Public Function Elements(Of T As Element)(doc As Document) As List(Of T)
        Return New FilteredElementCollector(doc).OfClass(GetType(T)).Cast(Of T).ToList()
    End Function

    Public Function Named(Of T As Element)(doc As Document, name As String) As T
        Return Elements(Of T)(doc).Single(Function(e) e.Name = name)
    End Function

    ''' <summary>The name of the element with this id.</summary>
    Public Function ElementName(doc As Document, id As ElementId) As String
        Return doc.GetElement(id).Name
    End Function

    ''' <summary>Every element of the document with its name, and each level's elevation.</summary>
    Public Function Snapshot(doc As Document) As List(Of String)
        Return New FilteredElementCollector(doc).OfClass(GetType(Element)).Select(Function(e) e.Id.ToString() & " " & e.Name & " " & If(TryCast(e, Level)?.Elevation, 0)).ToList()
    End Function

    ''' <summary>A point in metres, rounded to the millimetre: "(x,y,z)".</summary>
    Public Function Metres(p As XYZ) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", Math.Round(p.X * 0.3048, 3), Math.Round(p.Y * 0.3048, 3), Math.Round(p.Z * 0.3048, 3))
    End Function

    Public Function Metres(c As Curve) As String
        Return Metres(c.GetEndPoint(0)) & "-" & Metres(c.GetEndPoint(1))
    End Function

    Public Function Metres(l As CurveLoop) As String
        Return String.Join(" ", l.Select(Function(c) Metres(c.GetEndPoint(0))))
    End Function

    Public Function Metres(feet As Double) As Double
        Return Math.Round(feet * 0.3048, 3)
    End Function

    Private Function Descendants(c As Control) As List(Of Control)
        Dim all As New List(Of Control)
        For Each child As Control In c.Controls
            all.Add(child)
            all.AddRange(Descendants(child))
        Next
        Return all
    End Function

End Module
