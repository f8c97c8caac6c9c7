''' <summary>
''' The update-check window. The add-in creates it with the main form and shows nothing in it.
''' </summary>
Public Class Form_CheckUpdate
    Inherits System.Windows.Forms.Form
End Class
