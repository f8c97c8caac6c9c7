' Stand-in for part of the Revit API (points, curves, loops), written for this project from the add-in's
' calls; it is not Revit's code. Lengths are in feet, as in Revit.
Namespace Autodesk.Revit.DB

    Public Class XYZ
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x0 As Double, y0 As Double, z0 As Double)
            X = x0 : Y = y0 : Z = z0
        End Sub

        Public Shared ReadOnly Property Zero As New XYZ(0, 0, 0)
        Public Shared ReadOnly Property BasisX As New XYZ(1, 0, 0)
        Public Shared ReadOnly Property BasisZ As New XYZ(0, 0, 1)

        Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
            Return New XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
            Return New XYZ(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As XYZ) As XYZ
            Return New XYZ(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(f As Double, a As XYZ) As XYZ
            Return New XYZ(f * a.X, f * a.Y, f * a.Z)
        End Operator
        Public Shared Operator *(a As XYZ, f As Double) As XYZ
            Return f * a
        End Operator

        Public Function DotProduct(b As XYZ) As Double
            Return X * b.X + Y * b.Y + Z * b.Z
        End Function
        Public Function CrossProduct(b As XYZ) As XYZ
            Return New XYZ(Y * b.Z - Z * b.Y, Z * b.X - X * b.Z, X * b.Y - Y * b.X)
        End Function
        Public Function GetLength() As Double
            Return Math.Sqrt(DotProduct(Me))
        End Function
        Public Function Normalize() As XYZ
            Return (1 / GetLength()) * Me
        End Function
        Public Function DistanceTo(b As XYZ) As Double
            Return (b - Me).GetLength()
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0}, {1}, {2})", X, Y, Z)
        End Function
    End Class

    Public MustInherit Class Curve
        Friend P0, P1 As XYZ
        Public ReadOnly Property IsBound As Boolean = True

        Protected Sub New(a As XYZ, b As XYZ, bound As Boolean)
            P0 = a : P1 = b : IsBound = bound
        End Sub

        Public Function GetEndPoint(index As Integer) As XYZ
            If Not IsBound Then Throw New InvalidOperationException("The curve is unbound.")
            If index = 0 Then Return P0
            If index = 1 Then Return P1
            Throw New ArgumentOutOfRangeException(NameOf(index))
        End Function

        ' The same kind of curve with every defining point mapped by f (used to move, copy and rotate).
        Friend MustOverride Function Mapped(f As Func(Of XYZ, XYZ)) As Curve
    End Class

    Public Class Line
        Inherits Curve
        Friend Const ShortCurveTolerance As Double = 0.00256

        Private Sub New(a As XYZ, b As XYZ, bound As Boolean)
            MyBase.New(a, b, bound)
        End Sub

        Public Shared Function CreateBound(endpoint1 As XYZ, endpoint2 As XYZ) As Line
            ' This stub throws System.ArgumentException for a too-short line. Revit throws its own
            ' types from Autodesk.Revit.Exceptions, which do not derive from
            ' System.ArgumentException, so a Catch written against this stub would not catch
            ' Revit's exception. The same holds for the other ArgumentException and
            ' InvalidOperationException throws in these stubs.
            If endpoint1.DistanceTo(endpoint2) < ShortCurveTolerance Then Throw New ArgumentException("Curve length is too small for Revit's tolerance.")
            Return New Line(endpoint1, endpoint2, True)
        End Function

        Public Shared Function CreateUnbound(origin As XYZ, direction As XYZ) As Line
            Return New Line(origin, origin + direction.Normalize(), False)
        End Function

        Public ReadOnly Property Origin As XYZ
            Get
                Return P0
            End Get
        End Property

        Public ReadOnly Property Direction As XYZ
            Get
                Return (P1 - P0).Normalize()
            End Get
        End Property

        Friend Overrides Function Mapped(f As Func(Of XYZ, XYZ)) As Curve
            Return New Line(f(P0), f(P1), IsBound)
        End Function
    End Class

    Public Class CurveLoop
        Implements IEnumerable(Of Curve)
        Private Const Tol As Double = 0.0005
        Private ReadOnly _curves As New List(Of Curve)

        Public Sub Append(curve As Curve)
            If _curves.Count > 0 AndAlso _curves.Last().GetEndPoint(1).DistanceTo(curve.GetEndPoint(0)) > Tol Then
                Throw New ArgumentException("The curve does not start where the previous curve of the loop ends.")
            End If
            _curves.Add(curve)
        End Sub

        Public Function IsOpen() As Boolean
            Return _curves.Count = 0 OrElse _curves.Last().GetEndPoint(1).DistanceTo(_curves(0).GetEndPoint(0)) > Tol
        End Function

        Friend Function Copy() As CurveLoop
            Dim c As New CurveLoop()
            c._curves.AddRange(_curves)
            Return c
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Curve) Implements IEnumerable(Of Curve).GetEnumerator
            Return _curves.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return _curves.GetEnumerator()
        End Function
    End Class

    Public Class CurveArray
        Implements Collections.IEnumerable
        Private ReadOnly _curves As New List(Of Curve)

        Public Sub Append(curve As Curve)
            _curves.Add(curve)
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return _curves.Count
            End Get
        End Property

        Public Function GetEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return _curves.GetEnumerator()
        End Function
    End Class

End Namespace
