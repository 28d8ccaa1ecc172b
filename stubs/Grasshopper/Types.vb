' Stand-in for the host (Grasshopper): the data items ("goo") and their conversions.
Imports System.Globalization

Namespace Grasshopper.Kernel.Types

    ''' <summary>One data item of a parameter.</summary>
    Public Interface IGH_Goo
        ''' <summary>The .NET value the item holds.</summary>
        ReadOnly Property RawValue As Object
    End Interface

    Public MustInherit Class GH_Goo(Of T)
        Implements IGH_Goo

        Public Property Value As T

        Public ReadOnly Property RawValue As Object Implements IGH_Goo.RawValue
            Get
                Return Value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class GH_Integer
        Inherits GH_Goo(Of Integer)
        Public Sub New(value As Integer)
            Me.Value = value
        End Sub
    End Class

    Public Class GH_Number
        Inherits GH_Goo(Of Double)
        Public Sub New(value As Double)
            Me.Value = value
        End Sub
    End Class

    Public Class GH_Boolean
        Inherits GH_Goo(Of Boolean)
        Public Sub New(value As Boolean)
            Me.Value = value
        End Sub
    End Class

    Public Class GH_String
        Inherits GH_Goo(Of String)
        Public Sub New(value As String)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Turns items and .NET values into one another, as a parameter collects data and as
    ''' components read and write it.</summary>
    Public Module GH_Convert

        Public Function ToType(value As Object, target As Type) As Object
            If value Is Nothing OrElse target.IsInstanceOfType(value) Then Return value
            Dim goo = TryCast(value, IGH_Goo)
            Dim raw = If(goo Is Nothing, value, goo.RawValue)
            Dim inv = CultureInfo.InvariantCulture
            If target Is GetType(IGH_Goo) Then
                If TypeOf raw Is Integer Then Return New GH_Integer(CInt(raw))
                If TypeOf raw Is Double Then Return New GH_Number(CDbl(raw))
                If TypeOf raw Is Boolean Then Return New GH_Boolean(CBool(raw))
                If TypeOf raw Is String Then Return New GH_String(CStr(raw))
                ' A raw value of any other type makes this stub throw, whereas Grasshopper's
                ' GH_Convert.ToGoo wraps such a value in a GH_ObjectWrapper.
                Throw New InvalidCastException("No item type holds " & raw.GetType().Name & ".")
            End If
            If target Is GetType(GH_Integer) Then Return New GH_Integer(Convert.ToInt32(raw, inv))
            If target Is GetType(GH_Number) Then Return New GH_Number(Convert.ToDouble(raw, inv))
            Dim number As Double
            If target Is GetType(GH_Boolean) AndAlso TypeOf raw Is String AndAlso Double.TryParse(raw, NumberStyles.Float, inv, number) Then Return New GH_Boolean(number <> 0)
            If target Is GetType(GH_Boolean) Then Return New GH_Boolean(Convert.ToBoolean(raw, inv))
            If target Is GetType(GH_String) Then Return New GH_String(Convert.ToString(raw, inv))
            If target.IsInstanceOfType(raw) Then Return raw
            Return Convert.ChangeType(raw, target, inv)
        End Function

    End Module

End Namespace
