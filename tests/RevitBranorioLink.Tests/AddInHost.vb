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
    ''' <summary>How the next file dialog is answered: a file name, or Nothing for Cancel.</summary>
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
        Return Path.Combine(Path.GetDirectoryName(GetType(AddInHost).Assembly.Location), "Data", name)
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
                     Messages.Clear()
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
            Else
                f.DialogResult = DialogResult.Cancel
            End If
            f.Close()
        Next
    End Sub

End Module
