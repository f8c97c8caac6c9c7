' Stand-in for part of the Revit API (elements, types, parameters, locations), written for this project
' from the add-in's calls; it is not Revit's code. Every change is recorded for Transaction.RollBack.
Namespace Autodesk.Revit.DB

    ' Exists only so that VB accepts both el.Parameter(bip) and el.get_Parameter(bip): a VB property named
    ' Parameter implicitly declares get_Parameter, so the method has to live in a base class.
    Public MustInherit Class ElementBase
        Friend ParamList As New List(Of Parameter)

        Public Function get_Parameter(parameterId As BuiltInParameter) As Parameter
            If parameterId = BuiltInParameter.INVALID Then Return Nothing
            Return ParamList.FirstOrDefault(Function(p) p.BuiltIn = parameterId)
        End Function
    End Class

    Public Class Element
        Inherits ElementBase
        Private _name As String
        Friend TypeId As ElementId = ElementId.InvalidElementId
        Friend Props As New Dictionary(Of String, Object)   ' values of the settable properties of subclasses

        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Document As Document
        Public ReadOnly Property Category As Category
        Public ReadOnly Property LevelId As ElementId = ElementId.InvalidElementId
        Public ReadOnly Property Location As Location

        Friend Sub New(doc As Document, cat As BuiltInCategory, name As String, Optional level As ElementId = Nothing,
                       Optional type As ElementId = Nothing, Optional loc As Location = Nothing)
            Document = doc
            Id = doc.NewId()
            If cat <> BuiltInCategory.INVALID Then Category = DB.Category.Find(cat)
            _name = name
            If level IsNot Nothing Then LevelId = level
            If type IsNot Nothing Then TypeId = type
            If loc IsNot Nothing Then Location = loc : loc.Owner = Me
        End Sub

        ' Instances without a name of their own show their type's name, as in Revit.
        Public Property Name As String
            Get
                If _name Is Nothing AndAlso Document.GetElement(TypeId) IsNot Nothing Then Return Document.GetElement(TypeId).Name
                Return _name
            End Get
            Set(value As String)
                Document.CheckName(Me, value)
                Dim old = _name
                Document.Record(Sub() _name = old)
                _name = value
            End Set
        End Property

        Public ReadOnly Property Parameters As ParameterSet
            Get
                Return New ParameterSet(ParamList)
            End Get
        End Property

        Public ReadOnly Property Parameter As ParamAccessor
            Get
                Return New ParamAccessor(Me)
            End Get
        End Property

        Public Function LookupParameter(name As String) As DB.Parameter
            Return ParamList.FirstOrDefault(Function(p) p.Definition.Name = name)
        End Function

        Public Function GetTypeId() As ElementId
            Return TypeId
        End Function

        Friend Sub AddParameter(name As String, bip As BuiltInParameter, st As StorageType, value As Object, Optional isReadOnly As Boolean = False)
            ParamList.Add(New DB.Parameter(Me, name, bip, st, value, isReadOnly))
        End Sub

        Friend Function GetV(key As String) As Object
            Dim v As Object = Nothing
            Props.TryGetValue(key, v)
            Return v
        End Function

        Friend Sub SetV(key As String, value As Object)
            Dim had = Props.ContainsKey(key), old = GetV(key)
            Document.Record(Sub() If had Then Props(key) = old Else Props.Remove(key))
            Props(key) = value
        End Sub

        ' Elements whose names must be unique within a scope return that scope (Nothing: names may repeat).
        Friend Overridable Function NameScope() As String
            Return Nothing
        End Function

        ' True when deleting the element with this id deletes this element too.
        Friend Overridable Function DependsOn(id As ElementId) As Boolean
            Return id = LevelId OrElse id = TypeId
        End Function

        ' A copy with a new id, its own parameters and location, added to the document.
        Friend Function CopyAs(newName As String) As Element
            Dim c = DirectCast(MemberwiseClone(), Element)
            c._Id = Document.NewId()
            c._name = newName
            c.Props = New Dictionary(Of String, Object)(Props)
            c.ParamList = ParamList.Select(Function(p) New DB.Parameter(c, p.Definition.Name, p.BuiltIn, p.StorageType, p.Value, p.IsReadOnly)).ToList()
            If Location IsNot Nothing Then c._Location = Location.CloneFor(c)
            Return Document.Add(c)
        End Function

        ' Moves the element's geometry point by point (CopyElement, RotateElement).
        Friend Overridable Sub MoveBy(f As Func(Of XYZ, XYZ), translation As XYZ)
            If Location IsNot Nothing Then Location.Transform(f)
        End Sub
    End Class

    Public Class Category
        Private Shared ReadOnly Known As New Dictionary(Of BuiltInCategory, Category)
        Public ReadOnly Property Name As String
        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property BuiltInCategory As BuiltInCategory

        Private Sub New(bic As BuiltInCategory, n As String)
            BuiltInCategory = bic : Name = n : Id = New ElementId(CInt(bic))
        End Sub

        Friend Shared Function Find(bic As BuiltInCategory) As Category
            SyncLock Known
                If Not Known.ContainsKey(bic) Then
                    Dim n = bic.ToString().Substring(4)
                    Select Case bic
                        Case BuiltInCategory.OST_StructuralFraming : n = "Structural Framing"
                        Case BuiltInCategory.OST_StructuralColumns : n = "Structural Columns"
                        Case BuiltInCategory.OST_AnalyticalPanel : n = "Analytical Panels"
                        Case BuiltInCategory.OST_AnalyticalMember : n = "Analytical Members"
                        Case BuiltInCategory.OST_AnalyticalOpening : n = "Analytical Openings"
                        Case BuiltInCategory.OST_LoadCases : n = "Load Cases"
                        Case BuiltInCategory.OST_LineLoads : n = "Line Loads"
                        Case BuiltInCategory.OST_PointLoads : n = "Point Loads"
                        Case BuiltInCategory.OST_AreaLoads : n = "Area Loads"
                    End Select
                    Known(bic) = New Category(bic, n)
                End If
                Return Known(bic)
            End SyncLock
        End Function
    End Class

    Public Class Definition
        Public ReadOnly Property Name As String
        Friend Sub New(n As String)
            Name = n
        End Sub
    End Class

    Public Class Parameter
        Friend ReadOnly Owner As Element
        Friend ReadOnly BuiltIn As BuiltInParameter
        Friend Value As Object
        Public ReadOnly Property Definition As Definition
        Public ReadOnly Property StorageType As StorageType
        Public ReadOnly Property IsReadOnly As Boolean

        Friend Sub New(o As Element, n As String, bip As BuiltInParameter, st As StorageType, v As Object, ro As Boolean)
            Owner = o : Definition = New Definition(n) : BuiltIn = bip : StorageType = st : Value = v : IsReadOnly = ro
        End Sub

        Public Function [Set](value As Double) As Boolean
            Return Store(StorageType.Double, value)
        End Function
        ' As in Revit, an integer given to a Double parameter is stored as that number.
        Public Function [Set](value As Integer) As Boolean
            If StorageType = StorageType.Double Then Return Store(StorageType.Double, CDbl(value))
            Return Store(StorageType.Integer, value)
        End Function
        Public Function [Set](value As ElementId) As Boolean
            Return Store(StorageType.ElementId, value)
        End Function
        Public Function [Set](value As String) As Boolean
            Return Store(StorageType.String, value)
        End Function

        Private Function Store(kind As StorageType, v As Object) As Boolean
            If IsReadOnly Then Throw New InvalidOperationException("The parameter is read-only.")
            If kind <> StorageType Then Return False
            Dim old = Value
            Owner.Document.Record(Sub() Value = old)
            Value = v
            Return True
        End Function

        Public Function AsDouble() As Double
            Return If(StorageType = StorageType.Double, CDbl(Value), 0)
        End Function
        Public Function AsElementId() As ElementId
            Return If(StorageType = StorageType.ElementId, DirectCast(Value, ElementId), ElementId.InvalidElementId)
        End Function
        Public Function AsString() As String
            Return If(StorageType = StorageType.String, CStr(Value), Nothing)
        End Function
    End Class

    Public Class ParameterSet
        Implements Collections.IEnumerable
        Private ReadOnly _items As List(Of Parameter)
        Friend Sub New(items As List(Of Parameter))
            _items = items
        End Sub
        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Public Function GetEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ' The type of Element.Parameter: its default property takes a BuiltInParameter.
    Public Class ParamAccessor
        Private ReadOnly _el As Element
        Friend Sub New(el As Element)
            _el = el
        End Sub
        Default Public ReadOnly Property Item(parameterId As BuiltInParameter) As Parameter
            Get
                Return _el.get_Parameter(parameterId)
            End Get
        End Property
    End Class

    Public Class APIObject
        Public ReadOnly Property IsReadOnly As Boolean
    End Class

    Public MustInherit Class Location
        Inherits APIObject
        Friend Owner As Element
        Friend MustOverride Sub Transform(f As Func(Of XYZ, XYZ))
        Friend Function CloneFor(o As Element) As Location
            Dim c = DirectCast(MemberwiseClone(), Location)
            c.Owner = o
            Return c
        End Function
    End Class

    Public Class LocationCurve
        Inherits Location
        Private _curve As Curve
        Friend Sub New(c As Curve)
            _curve = c
        End Sub
        Public Property Curve As Curve
            Get
                Return _curve
            End Get
            Set(value As Curve)
                If value Is Nothing OrElse Not value.IsBound Then Throw New ArgumentException("The location curve must be bound.")
                Dim old = _curve
                Owner.Document.Record(Sub() _curve = old)
                _curve = value
            End Set
        End Property
        Friend Overrides Sub Transform(f As Func(Of XYZ, XYZ))
            Curve = _curve.Mapped(f)
        End Sub
    End Class

    Public Class LocationPoint
        Inherits Location
        Private _point As XYZ, _rotation As Double
        Friend Sub New(p As XYZ)
            _point = p
        End Sub
        ''' <summary>
        ''' This property is read-only in this stub. In Revit, LocationPoint.Point can also be set,
        ''' which moves the element.
        ''' </summary>
        Public ReadOnly Property Point As XYZ
            Get
                Return _point
            End Get
        End Property
        ' Angle about the vertical, in radians.
        Public ReadOnly Property Rotation As Double
            Get
                Return _rotation
            End Get
        End Property
        Friend Overrides Sub Transform(f As Func(Of XYZ, XYZ))
            Dim old = _point
            Owner.Document.Record(Sub() _point = old)
            _point = f(_point)
        End Sub
        Friend Sub Turn(angle As Double)
            Dim old = _rotation
            Owner.Document.Record(Sub() _rotation = old)
            _rotation += angle
        End Sub
    End Class

    Public Class DatumPlane
        Inherits Element
        Friend Sub New(doc As Document, cat As BuiltInCategory, name As String)
            MyBase.New(doc, cat, name)
        End Sub
        ' The stand-in has no views, so there are no extents to change.
        Public Sub Maximize3DExtents()
        End Sub
    End Class

    Public Class Level
        Inherits DatumPlane
        Private Sub New(doc As Document, elevation As Double)
            MyBase.New(doc, BuiltInCategory.OST_Levels, FreeName(doc))
            Props("Elevation") = elevation
        End Sub

        Public Shared Function Create(document As Document, elevation As Double) As Level
            Return document.Add(New Level(document, elevation))
        End Function

        Public Property Elevation As Double
            Get
                Return GetV("Elevation")
            End Get
            Set(value As Double)
                SetV("Elevation", value)
            End Set
        End Property

        ' "Level n" with the smallest n that no level uses, as Revit names new levels.
        Friend Shared Function FreeName(doc As Document) As String
            Dim n = 1
            While doc.Items.Values.Any(Function(e) TypeOf e Is Level AndAlso e.Name = "Level " & n)
                n += 1
            End While
            Return "Level " & n
        End Function

        Friend Overrides Function NameScope() As String
            Return "Level"
        End Function
        Friend Overrides Sub MoveBy(f As Func(Of XYZ, XYZ), translation As XYZ)
            If translation IsNot Nothing Then Elevation += translation.Z
        End Sub
    End Class

    Public Class ElementType
        Inherits Element
        Friend FamilyNameF As String
        Friend Sub New(doc As Document, cat As BuiltInCategory, name As String, familyName As String)
            MyBase.New(doc, cat, name)
            FamilyNameF = familyName
        End Sub

        Public Overridable ReadOnly Property FamilyName As String
            Get
                Return FamilyNameF
            End Get
        End Property

        ' A copy of the type (class, category, family, parameters, compound structure) under a new, unused name.
        Public Function Duplicate(name As String) As ElementType
            Return DirectCast(CopyAs(name), ElementType)
        End Function

        Friend Overrides Function NameScope() As String
            Return Me.GetType().Name & "|" & Category?.Name & "|" & FamilyName
        End Function
    End Class

    Public Class HostObjAttributes
        Inherits ElementType
        Private _cs As CompoundStructure
        Friend Sub New(doc As Document, cat As BuiltInCategory, name As String, familyName As String, cs As CompoundStructure)
            MyBase.New(doc, cat, name, familyName)
            _cs = cs
        End Sub

        ' A copy: changing it changes nothing until SetCompoundStructure.
        Public Function GetCompoundStructure() As CompoundStructure
            Return _cs?.Copy()
        End Function

        Public Sub SetCompoundStructure(compoundStructure As CompoundStructure)
            Dim old = _cs
            Document.Record(Sub() _cs = old)
            ' The structure is stored without validation. Passing Nothing fails here with a
            ' NullReferenceException from Copy, whereas Revit throws ArgumentNullException for a
            ' null argument.
            _cs = compoundStructure.Copy()
        End Sub
    End Class

    Public Class WallType
        Inherits HostObjAttributes
        Public ReadOnly Property Kind As WallKind
        Friend Sub New(doc As Document, name As String, kind0 As WallKind, cs As CompoundStructure)
            MyBase.New(doc, BuiltInCategory.OST_Walls, name, "Basic Wall", cs)
            Kind = kind0
        End Sub
    End Class

    Public Class FloorType
        Inherits HostObjAttributes
        Friend Sub New(doc As Document, name As String, cs As CompoundStructure)
            MyBase.New(doc, BuiltInCategory.OST_Floors, name, "Floor", cs)
        End Sub
    End Class

    Public Class CompoundStructureLayer
        Public Property Width As Double
        Public Property MaterialId As ElementId
        Public Sub New(width0 As Double, materialId0 As ElementId)
            Width = width0 : MaterialId = materialId0
        End Sub
    End Class

    Public Class CompoundStructure
        Private ReadOnly _layers As List(Of CompoundStructureLayer)
        Private ReadOnly _firstCore As Integer

        Friend Sub New(layers As IEnumerable(Of CompoundStructureLayer), firstCore As Integer)
            _layers = layers.Select(Function(l) New CompoundStructureLayer(l.Width, l.MaterialId)).ToList()
            _firstCore = firstCore
        End Sub

        Friend Function Copy() As CompoundStructure
            Return New CompoundStructure(_layers, _firstCore)
        End Function

        ' Copies of the layers, as in Revit.
        Public Function GetLayers() As IList(Of CompoundStructureLayer)
            Return Copy()._layers
        End Function

        Public Function GetFirstCoreLayerIndex() As Integer
            Return _firstCore
        End Function

        Public Sub SetLayerWidth(layerIdx As Integer, width As Double)
            Layer(layerIdx).Width = width
        End Sub

        Public Sub SetMaterialId(layerIdx As Integer, materialId As ElementId)
            Layer(layerIdx).MaterialId = materialId
        End Sub

        Private Function Layer(i As Integer) As CompoundStructureLayer
            If i < 0 OrElse i >= _layers.Count Then Throw New ArgumentOutOfRangeException("layerIdx", "No layer " & i & " in the compound structure.")
            Return _layers(i)
        End Function
    End Class

    Public Class Wall
        Inherits Element
        Private Sub New(doc As Document, levelId0 As ElementId, typeId0 As ElementId, curve As Curve)
            MyBase.New(doc, BuiltInCategory.OST_Walls, Nothing, levelId0, typeId0, New LocationCurve(curve))
        End Sub

        Public Shared Function Create(document As Document, curve As Curve, wallTypeId As ElementId, levelId As ElementId, height As Double,
                                      offset As Double, flip As Boolean, structural As Boolean) As Wall
            If Not TypeOf document.GetElement(wallTypeId) Is WallType Then Throw New ArgumentException("wallTypeId is not a wall type.")
            If Not TypeOf document.GetElement(levelId) Is Level Then Throw New ArgumentException("levelId is not a level.")
            If curve Is Nothing OrElse Not curve.IsBound Then Throw New ArgumentException("The wall curve must be bound.")
            If height <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(height))
            ' The flip and structural arguments are ignored here: the wall is neither flipped nor
            ' made structural, whereas Revit's Wall.Create applies both.
            Dim w As New Wall(document, levelId, wallTypeId, curve)
            w.AddParameter("Unconnected Height", BuiltInParameter.WALL_USER_HEIGHT_PARAM, StorageType.Double, height)
            w.AddParameter("Base Offset", BuiltInParameter.WALL_BASE_OFFSET, StorageType.Double, offset)
            w.AddParameter("Structural Material", BuiltInParameter.INVALID, StorageType.ElementId, ElementId.InvalidElementId)
            Return document.Add(w)
        End Function

        Public ReadOnly Property WallType As WallType
            Get
                Return Document.GetElement(TypeId)
            End Get
        End Property
    End Class

    Public Class Floor
        Inherits Element
        ' Stand-in only (read-back for the host and tests): the loops given to Create.
        Public ReadOnly Property Profile As IList(Of CurveLoop)

        Private Sub New(doc As Document, levelId0 As ElementId, typeId0 As ElementId, loops As IList(Of CurveLoop))
            MyBase.New(doc, BuiltInCategory.OST_Floors, Nothing, levelId0, typeId0)
            Profile = loops.Select(Function(l) l.Copy()).ToList()
        End Sub

        Public Shared Function Create(document As Document, profile As IList(Of CurveLoop), floorTypeId As ElementId, levelId As ElementId) As Floor
            If Not TypeOf document.GetElement(floorTypeId) Is FloorType Then Throw New ArgumentException("floorTypeId is not a floor type.")
            If Not TypeOf document.GetElement(levelId) Is Level Then Throw New ArgumentException("levelId is not a level.")
            If profile Is Nothing OrElse profile.Count = 0 OrElse profile.Any(Function(l) l.IsOpen()) Then Throw New ArgumentException("The floor profile must be closed.")
            Dim f As New Floor(document, levelId, floorTypeId, profile)
            f.AddParameter("Height Offset From Level", BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM, StorageType.Double, 0.0)
            f.AddParameter("Structural Material", BuiltInParameter.INVALID, StorageType.ElementId, ElementId.InvalidElementId)
            Return document.Add(f)
        End Function

        Public ReadOnly Property FloorType As FloorType
            Get
                Return Document.GetElement(TypeId)
            End Get
        End Property
    End Class

    Public Class Opening
        Inherits Element
        Private ReadOnly _curves As New List(Of Curve)
        Public ReadOnly Property Host As Element

        Friend Sub New(doc As Document, host0 As Element, profile As CurveArray)
            MyBase.New(doc, BuiltInCategory.INVALID, "Opening")
            Host = host0
            For Each c As Curve In profile
                _curves.Add(c)
            Next
        End Sub

        Public ReadOnly Property BoundaryCurves As CurveArray
            Get
                Dim a As New CurveArray()
                _curves.ForEach(AddressOf a.Append)
                Return a
            End Get
        End Property

        Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return id = Host.Id
        End Function
    End Class

    Public Class Family
        Inherits Element
        Public ReadOnly Property FamilyCategory As Category
        Friend Sub New(doc As Document, name As String, cat As BuiltInCategory)
            MyBase.New(doc, BuiltInCategory.INVALID, name)
            FamilyCategory = DB.Category.Find(cat)
        End Sub

        Public Function GetFamilySymbolIds() As ISet(Of ElementId)
            Return New HashSet(Of ElementId)(Document.Items.Values.OfType(Of FamilySymbol)().Where(Function(s) s.Family Is Me).Select(Function(s) s.Id))
        End Function
    End Class

    Public Class FamilySymbol
        Inherits ElementType
        Public ReadOnly Property Family As Family
        Friend Sub New(doc As Document, fam As Family, name As String)
            MyBase.New(doc, fam.FamilyCategory.BuiltInCategory, name, Nothing)
            Family = fam
        End Sub
        Public Overrides ReadOnly Property FamilyName As String
            Get
                Return Family.Name
            End Get
        End Property
        Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return id = Family.Id
        End Function
    End Class

    Public Class FamilyInstance
        Inherits Element
        Public ReadOnly Property StructuralType As StructuralType
        Public ReadOnly Property StructuralUsage As StructuralInstanceUsage

        Private Sub New(doc As Document, symbol As FamilySymbol, level As Level, st As StructuralType, loc As Location)
            MyBase.New(doc, symbol.Category.BuiltInCategory, Nothing, level?.Id, symbol.Id, loc)
            StructuralType = st
            StructuralUsage = If(st = StructuralType.Column, StructuralInstanceUsage.Column, If(st = StructuralType.Beam, StructuralInstanceUsage.Girder, StructuralInstanceUsage.Undefined))
        End Sub

        ' Beams get a location line (one foot along X until the caller sets it), all others a location point.
        Friend Shared Function Create(doc As Document, p As XYZ, symbol As FamilySymbol, level As Level, st As StructuralType) As FamilyInstance
            If symbol Is Nothing OrElse p Is Nothing Then Throw New ArgumentNullException(If(symbol Is Nothing, "symbol", "location"))
            ' Revit throws when the symbol has not been activated; this stub places any symbol
            ' that is in the document.
            If doc.GetElement(symbol.Id) IsNot symbol OrElse (level IsNot Nothing AndAlso doc.GetElement(level.Id) IsNot level) Then Throw New ArgumentException("The symbol or level is not in the document.")
            Dim loc As Location = If(st = StructuralType.Beam, New LocationCurve(Line.CreateBound(p, p + XYZ.BasisX)), New LocationPoint(p))
            Dim fi As New FamilyInstance(doc, symbol, level, st, loc)
            fi.AddParameter("Structural Material", BuiltInParameter.INVALID, StorageType.ElementId, ElementId.InvalidElementId)
            If st = StructuralType.Beam Then fi.AddParameter("z Offset Value", BuiltInParameter.INVALID, StorageType.Double, 0.0)
            If st = StructuralType.Column Then
                fi.AddParameter("Top Level", BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, StorageType.ElementId, ElementId.InvalidElementId)
                fi.AddParameter("Base Offset", BuiltInParameter.INVALID, StorageType.Double, 0.0)
                fi.AddParameter("Top Offset", BuiltInParameter.INVALID, StorageType.Double, 0.0)
            End If
            Return doc.Add(fi)
        End Function

        Public ReadOnly Property Symbol As FamilySymbol
            Get
                Return Document.GetElement(TypeId)
            End Get
        End Property
    End Class

    Public Class Material
        Inherits Element
        Friend Sub New(doc As Document, name As String)
            MyBase.New(doc, BuiltInCategory.OST_Materials, name)
        End Sub

        Public Function Duplicate(name As String) As Material
            Return DirectCast(CopyAs(name), Material)
        End Function

        Friend Overrides Function NameScope() As String
            Return "Material"
        End Function
    End Class

    ' Only its class is used (to collect and delete beam systems); the stand-in never creates one.
    Public Class BeamSystem
        Inherits Element
        Private Sub New(doc As Document)
            MyBase.New(doc, BuiltInCategory.INVALID, Nothing)
        End Sub
    End Class

End Namespace
