Imports Autodesk.Revit.UI

''' <summary>
''' The add-in's external command. Revit calls Execute; it keeps the application, the active
''' document and the creation application for the modules, and shows the import form modally.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class Command
    Implements IExternalCommand

    Public Shared rvtApp As UIApplication
    Public Shared rvtDoc As UIDocument
    Public Shared rvt_createApp As Autodesk.Revit.Creation.Application

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute
        rvtApp = commandData.Application
        rvtDoc = rvtApp.ActiveUIDocument
        rvt_createApp = rvtApp.Application.Create
        Form1.ShowDialog()
        Return Result.Succeeded
    End Function

End Class
