''' <summary>
''' One entry of a parameter map. Source and Target are parameter indices, and -1 means the entry
''' has no parameter on that side.
''' </summary>
Public Class MappingPair
    Public Sub New(source As Integer, target As Integer)
        Me.Source = source
        Me.Target = target
    End Sub

    Public ReadOnly Property Source As Integer
    Public ReadOnly Property Target As Integer
End Class

''' <summary>
''' The map Run Loop keeps between its own parameters and the D streams of the loop file. It is
''' saved as text, "source:target" entries joined by ";", and FromString reads that text back; empty
''' text gives an empty map.
''' </summary>
Public Class MappingList
    Private ReadOnly Pairs As New List(Of MappingPair)

    Public Sub Add(source As Integer, target As Integer)
        Pairs.Add(New MappingPair(source, target))
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Pairs.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As MappingPair
        Get
            Return Pairs(index)
        End Get
    End Property

    Public Sub Clear()
        Pairs.Clear()
    End Sub

    Public Overrides Function ToString() As String
        Return String.Join(";", Pairs.Select(Function(pair) pair.Source & ":" & pair.Target))
    End Function

    Public Shared Function FromString(text As String) As MappingList
        Dim map As New MappingList
        If String.IsNullOrEmpty(text) Then Return map
        For Each entry In text.Split(";"c)
            Dim parts = entry.Split(":"c)
            map.Add(CInt(parts(0)), CInt(parts(1)))
        Next
        Return map
    End Function
End Class
