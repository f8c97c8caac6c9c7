' Stand-in for part of the Revit API (application, creation objects, UI, command attributes), written for
' this project from the add-in's calls; it is not Revit's code.
Namespace Autodesk.Revit.ApplicationServices

    Public Class Application
        Public ReadOnly Property Create As New Creation.Application()

        ' A new, unsaved in-memory document (PathName "") holding what a structural project template holds.
        ' Internal units are feet whatever the unit system.
        Public Function NewProjectDocument(unitSystem As UnitSystem) As Document
            Const ft As Double = 1 / 0.3048, pa As Double = 0.3048     ' feet per metre; kg/(ft s^2) per pascal
            Dim d As New Document()
            Level.Create(d, 0)
            Level.Create(d, 4 * ft)
            Dim concrete = d.Add(New Material(d, "Concrete - Cast-in-Place Concrete"))
            For i = 0 To 2
                concrete.AddParameter("Young Modulus " & "XYZ"(i), BuiltInParameter.PHY_MATERIAL_PARAM_YOUNG_MOD1 + i, StorageType.Double, 24800000000.0 * pa)
                concrete.AddParameter("Poisson Ratio " & "XYZ"(i), BuiltInParameter.PHY_MATERIAL_PARAM_POISSON_MOD1 + i, StorageType.Double, 0.2)
            Next
            concrete.AddParameter("Minimum Yield Stress", BuiltInParameter.PHY_MATERIAL_PARAM_MINIMUM_YIELD_STRESS, StorageType.Double, 27600000.0 * pa)
            d.Add(New WallType(d, "Generic - 200mm", WallKind.Basic, New CompoundStructure({New CompoundStructureLayer(0.2 * ft, concrete.Id)}, 0)))
            d.Add(New FloorType(d, "Generic 150mm", New CompoundStructure({New CompoundStructureLayer(0.15 * ft, concrete.Id)}, 0)))
            AddFamily(d, "Concrete-Rectangular Beam", BuiltInCategory.OST_StructuralFraming, "300 x 600mm", 0.3 * ft, 0.6 * ft)
            AddFamily(d, "Concrete-Rectangular-Column", BuiltInCategory.OST_StructuralColumns, "300 x 450mm", 0.3 * ft, 0.45 * ft)
            AddFamily(d, "Concrete-Round-Column", BuiltInCategory.OST_StructuralColumns, "300mm", 0.3 * ft, 0)
            d.Add(New LineLoadType(d, "Line Load 1"))
            d.Add(New PointLoadType(d, "Point Load 1"))
            d.Add(New AreaLoadType(d, "Area Load 1"))
            LoadCase.Create(d, "DL1", LoadNature.Create(d, "Dead").Id, LoadCaseCategory.Dead)
            LoadCase.Create(d, "LL1", LoadNature.Create(d, "Live").Id, LoadCaseCategory.Live)
            Return d
        End Function

        ' A family with one symbol whose type parameters b and h (h only when given) are section sizes in feet.
        Private Shared Sub AddFamily(d As Document, family As String, cat As BuiltInCategory, symbol As String, b As Double, h As Double)
            Dim s = d.Add(New FamilySymbol(d, d.Add(New Family(d, family, cat)), symbol))
            s.AddParameter("b", BuiltInParameter.INVALID, StorageType.Double, b)
            If h > 0 Then s.AddParameter("h", BuiltInParameter.INVALID, StorageType.Double, h)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Revit.Creation

    Public Class Application
        Public Function NewCurveArray() As CurveArray
            Return New CurveArray()
        End Function
    End Class

    Public Class Document
        Private ReadOnly _doc As DB.Document
        Friend Sub New(doc As DB.Document)
            _doc = doc
        End Sub

        ' Beams get a writable location line, other structural types a location point.
        Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
            Return FamilyInstance.Create(_doc, location, symbol, level, structuralType)
        End Function

        Public Function NewOpening(hostElement As Element, profile As CurveArray, bPerpendicularFace As Boolean) As Opening
            If hostElement Is Nothing OrElse _doc.GetElement(hostElement.Id) IsNot hostElement Then Throw New ArgumentException("The host is not in the document.")
            If profile Is Nothing OrElse profile.Size = 0 Then Throw New ArgumentException("The opening profile is empty.")
            Return _doc.Add(New Opening(_doc, hostElement, profile))
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Class ExternalCommandData
        Public ReadOnly Property Application As UIApplication
        ' Stand-in only: Revit makes this object itself; here the host does.
        Public Sub New(app As UIApplication)
            Application = app
        End Sub
    End Class

    Public Class UIApplication
        Public ReadOnly Property Application As ApplicationServices.Application
        ' Stand-in only: settable, so that the host can make a document the active one.
        Public Property ActiveUIDocument As UIDocument
        Public Sub New(app As ApplicationServices.Application)
            Application = app
        End Sub
    End Class

    Public Class UIDocument
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

End Namespace

Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode
        Manual = 1
        [ReadOnly] = 2
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        Public ReadOnly Property Mode As TransactionMode
        Public Sub New(mode0 As TransactionMode)
            Mode = mode0
        End Sub
    End Class

End Namespace

' Namespaces the add-in imports without using anything from them; each holds one empty type so that it exists.
Namespace Autodesk.Revit.UI.Selection
    Public Class Selection
    End Class
End Namespace
Namespace Autodesk.Revit.DB.Plumbing
    Public Class Pipe
    End Class
End Namespace
Namespace Autodesk.Revit.DB.Electrical
    Public Class Wire
    End Class
End Namespace
Namespace Autodesk.Revit.DB.Events
    Public Class DocumentChangedEventArgs
    End Class
End Namespace
Namespace Autodesk.Revit.DB.ExtensibleStorage
    Public Class Schema
    End Class
End Namespace
