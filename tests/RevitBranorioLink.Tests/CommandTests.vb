Imports Autodesk.Revit.UI

Public Class CommandTests

    <Fact>
    Public Sub Execute_opens_the_import_form_on_the_active_document()
        Dim doc = NewDocument()
        Dim title As String = Nothing
        Dim result = AddInHost.Run(doc, Sub()
                                            title = Form1.Text
                                            ' Execute must keep the very UIDocument it was handed,
                                            ' since later steps such as the readers' transactions
                                            ' take the document from Command.rvtDoc.
                                            Assert.Same(doc, Command.rvtDoc.Document)
                                            Assert.NotNull(Command.rvt_createApp)
                                            Assert.True(Form1.ImportRCBButton.Enabled)
                                        End Sub)
        Assert.Equal(Result.Succeeded, result)
        Assert.StartsWith("Branorio Import Plug-in for Autodesk Revit", title)
        ' Run returns only after its timer has closed the form, so the form must be hidden by now.
        Assert.False(Form1.Visible)
    End Sub

End Class
