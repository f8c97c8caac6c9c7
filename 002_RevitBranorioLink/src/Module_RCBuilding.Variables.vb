' Holds module-wide state: a public error code and a storey count private to this module.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB
Imports System.Windows.Forms
Imports System.Math

Module Module_RCBuilding

    ''' <summary>
    ''' Inside the import click handler, a local variable of the same name hides this field.
    ''' </summary>
    Public BuildingError As Integer
    Dim NSTOREYG As Integer '!NUMBER OF STOREYS

End Module
