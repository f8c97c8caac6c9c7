' Stand-in for Revit's own part in running the add-in, written for this project (not Revit's code): load the
' add-in named in an .addin manifest, run its external command on a new in-memory document, print the document.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

Module Program
    Const M As Double = 0.3048   ' metres per foot

    <STAThread>
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: RevitHost <manifest.addin>")
            Return 2
        End If
        Dim manifest = Path.GetFullPath(args(0))
        ' Only the first AddIn entry whose Type is Command is used, and its command runs at once;
        ' Revit reads every AddIn entry of a manifest, Application ones too, and runs a command
        ' only when the user starts it.
        Dim addIn = XDocument.Load(manifest).Root.Elements("AddIn").First(Function(a) CStr(a.Attribute("Type")) = "Command")
        Dim asmPath = Path.Combine(Path.GetDirectoryName(manifest), addIn.Element("Assembly").Value.Trim())
        ' As Revit does, resolve the add-in's references by simple name: an assembly already loaded (RevitAPI)
        ' or a DLL in the add-in's folder, whatever version was asked for.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(s, e)
                Dim name = New AssemblyName(e.Name).Name
                Dim file = Path.Combine(Path.GetDirectoryName(asmPath), name & ".dll")
                Return If(AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = name), If(IO.File.Exists(file), Assembly.LoadFrom(file), Nothing))
            End Function
        Dim asm = Assembly.LoadFrom(asmPath)

        Dim app As New Autodesk.Revit.ApplicationServices.Application()
        ' Each run gets a new empty metric project, where Revit runs a command on the document the
        ' user has active.
        Dim doc = app.NewProjectDocument(UnitSystem.Metric)
        Dim uiApp As New UIApplication(app) With {.ActiveUIDocument = New UIDocument(doc)}
        Dim command = DirectCast(Activator.CreateInstance(asm.GetType(addIn.Element("FullClassName").Value.Trim(), True)), IExternalCommand)
        Dim message = ""
        ' The message only goes to standard error, and Main returns 0 whatever Execute returns;
        ' Revit shows the message to the user when a command returns Failed.
        Dim result = command.Execute(New ExternalCommandData(uiApp), message, New ElementSet())
        Console.Error.WriteLine("Execute: " & result.ToString() & If(String.IsNullOrEmpty(message), "", " (" & message & ")"))

        For Each e In New FilteredElementCollector(doc).OfClass(GetType(Element))
            Console.WriteLine(Describe(e))
        Next
        Return 0
    End Function

    Function F(x As Double) As String
        Return x.ToString("0.###", CultureInfo.InvariantCulture)
    End Function
    Function Pt(p As XYZ) As String            ' a point, in metres
        Return "(" & F(p.X * M) & "," & F(p.Y * M) & "," & F(p.Z * M) & ")"
    End Function
    Function Vec(v As XYZ) As String           ' a force or moment, as given
        Return "(" & F(v.X) & "," & F(v.Y) & "," & F(v.Z) & ")"
    End Function
    Function Ln(c As Curve) As String
        Return Pt(c.GetEndPoint(0)) & "-" & Pt(c.GetEndPoint(1))
    End Function
    Function Lp(l As CurveLoop) As String
        Return "[" & String.Join(" ", l.Select(Function(c) Pt(c.GetEndPoint(0)))) & "]"
    End Function
    Function Nm(d As Document, id As ElementId) As String
        Dim e = d.GetElement(id)
        Return If(e Is Nothing, "-", """" & e.Name & """")
    End Function
    ' Every parameter: doubles times factor (metres for lengths), ids as the element's name.
    Function Params(e As Element, factor As Double) As String
        Dim s = ""
        For Each p As Parameter In e.Parameters
            s &= " " & p.Definition.Name.Replace(" ", "_") & "=" &
                If(p.StorageType = StorageType.Double, F(p.AsDouble() * factor), If(p.StorageType = StorageType.ElementId, Nm(e.Document, p.AsElementId()), p.AsString()))
        Next
        Return s
    End Function

    Function Describe(e As Element) As String
        Dim d = e.Document
        Dim s = e.GetType().Name & " #" & e.Id.ToString() & " """ & e.Name & """"
        If d.GetElement(e.GetTypeId()) IsNot Nothing Then s &= " type=" & Nm(d, e.GetTypeId())
        If d.GetElement(e.LevelId) IsNot Nothing Then s &= " level=" & Nm(d, e.LevelId)
        If TypeOf e.Location Is LocationCurve Then s &= " line=" & Ln(DirectCast(e.Location, LocationCurve).Curve)
        If TypeOf e.Location Is LocationPoint Then
            s &= " point=" & Pt(DirectCast(e.Location, LocationPoint).Point) & " rotation=" & F(DirectCast(e.Location, LocationPoint).Rotation * 180 / Math.PI)
        End If
        Dim assoc = AnalyticalToPhysicalAssociationManager.GetAnalyticalToPhysicalAssociationManager(d).GetAssociatedElementId(e.Id)
        Select Case True
            Case TypeOf e Is Level
                s &= " elevation=" & F(DirectCast(e, Level).Elevation * M)
            Case TypeOf e Is HostObjAttributes
                s &= " layers=" & String.Join("/", DirectCast(e, HostObjAttributes).GetCompoundStructure().GetLayers().Select(Function(l) F(l.Width * M) & ":" & Nm(d, l.MaterialId)))
            Case TypeOf e Is FamilySymbol
                s &= " family=""" & DirectCast(e, FamilySymbol).FamilyName & """ category=""" & e.Category.Name & """" & Params(e, M)
            Case TypeOf e Is Family
                s &= " category=""" & DirectCast(e, Family).FamilyCategory.Name & """"
            Case TypeOf e Is Material
                s &= Params(e, 1)
            Case TypeOf e Is Wall
                s &= Params(e, M)
            Case TypeOf e Is Floor
                s &= " profile=" & String.Join("", DirectCast(e, Floor).Profile.Select(AddressOf Lp)) & Params(e, M)
            Case TypeOf e Is Opening
                s &= " host=#" & DirectCast(e, Opening).Host.Id.ToString() & " boundary=[" & String.Join(" ", DirectCast(e, Opening).BoundaryCurves.Cast(Of Curve)().Select(Function(c) Pt(c.GetEndPoint(0)))) & "]"
            Case TypeOf e Is FamilyInstance
                s &= " structural=" & DirectCast(e, FamilyInstance).StructuralType.ToString() & Params(e, M)
            Case TypeOf e Is AnalyticalElement
                Dim a = DirectCast(e, AnalyticalElement)
                s &= " role=" & a.StructuralRole.ToString() & " material=" & Nm(d, a.MaterialId)
                If TypeOf e Is AnalyticalPanel Then
                    Dim p = DirectCast(e, AnalyticalPanel)
                    s &= " thickness=" & F(p.Thickness * M) & " contour=" & Lp(p.GetOuterContour()) & " openings=" & String.Join(",", p.GetAnalyticalOpeningsIds().Select(Function(i) "#" & i.ToString()))
                ElseIf TypeOf e Is AnalyticalOpening Then
                    s &= " panel=#" & DirectCast(e, AnalyticalOpening).PanelId.ToString() & " contour=" & Lp(DirectCast(e, AnalyticalOpening).GetOuterContour())
                ElseIf TypeOf e Is AnalyticalMember Then
                    Dim m0 = DirectCast(e, AnalyticalMember)
                    s &= " curve=" & Ln(m0.GetCurve()) & " section=" & Nm(d, m0.SectionTypeId) & " rotation=" & F(m0.CrossSectionRotation * 180 / Math.PI)
                End If
                If assoc <> ElementId.InvalidElementId Then s &= " physical=#" & assoc.ToString()
            Case TypeOf e Is LoadBase
                Dim l = DirectCast(e, LoadBase)
                If TypeOf e Is LineLoad Then
                    Dim x = DirectCast(e, LineLoad)
                    s &= " line=" & Pt(x.StartPoint) & "-" & Pt(x.EndPoint) & " force=" & Vec(x.ForceVector1) & " moment=" & Vec(x.MomentVector1)
                ElseIf TypeOf e Is PointLoad Then
                    Dim x = DirectCast(e, PointLoad)
                    s &= " point=" & Pt(x.Point) & " force=" & Vec(x.ForceVector) & " moment=" & Vec(x.MomentVector)
                ElseIf TypeOf e Is AreaLoad Then
                    Dim x = DirectCast(e, AreaLoad)
                    s &= " loops=" & String.Join("", x.GetLoops().Select(AddressOf Lp)) & " force=" & Vec(x.ForceVector1)
                End If
                s &= " case=" & Nm(d, l.LoadCaseId) & " host=#" & l.HostElementId.ToString()
            Case TypeOf e Is LoadCase
                s &= " nature=" & Nm(d, DirectCast(e, LoadCase).NatureId) & " category=" & DirectCast(e, LoadCase).LoadCaseCategory.ToString()
            Case TypeOf e Is LoadCombination
                s &= " type=" & DirectCast(e, LoadCombination).Type.ToString() & " state=" & DirectCast(e, LoadCombination).State.ToString()
        End Select
        If TypeOf e Is Wall OrElse TypeOf e Is Floor OrElse TypeOf e Is FamilyInstance Then
            If assoc <> ElementId.InvalidElementId Then s &= " analytical=#" & assoc.ToString()
        End If
        Return s
    End Function
End Module
