' Stand-in for the host (Grasshopper): data paths and data trees.
Imports System.Collections

Namespace Grasshopper.Kernel.Data

    ''' <summary>Address of a branch: a row of integer indices, ordered element by element, a prefix first.</summary>
    Public Class GH_Path
        Implements IComparable(Of GH_Path)

        Private ReadOnly m_indices As Integer()

        Public Sub New(ParamArray indices As Integer())
            m_indices = CType(indices.Clone(), Integer())
        End Sub

        Public Sub New(other As GH_Path)
            m_indices = CType(other.m_indices.Clone(), Integer())
        End Sub

        Public ReadOnly Property Indices As Integer()
            Get
                Return CType(m_indices.Clone(), Integer())
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return m_indices.Length
            End Get
        End Property

        Public Function Dimension(index As Integer) As Integer
            Return m_indices(index)
        End Function

        Public Function CullFirstElement() As GH_Path
            Return New GH_Path(m_indices.Skip(1).ToArray())
        End Function

        Public Function PrependElement(element As Integer) As GH_Path
            Return New GH_Path({element}.Concat(m_indices).ToArray())
        End Function

        Public Function CompareTo(other As GH_Path) As Integer Implements IComparable(Of GH_Path).CompareTo
            For i = 0 To Math.Min(Length, other.Length) - 1
                If m_indices(i) <> other.m_indices(i) Then Return m_indices(i).CompareTo(other.m_indices(i))
            Next
            Return Length.CompareTo(other.Length)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, GH_Path)
            Return other IsNot Nothing AndAlso CompareTo(other) = 0
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim hash = 17
            For Each i In m_indices
                hash = hash * 31 + i
            Next
            Return hash
        End Function

        Public Overrides Function ToString() As String
            Return "{" & String.Join(";", m_indices) & "}"
        End Function
    End Class

    ''' <summary>What a parameter's data tree offers whatever its item type.</summary>
    Public Interface IGH_Structure
        ReadOnly Property Paths As IList(Of GH_Path)
        ReadOnly Property PathCount As Integer
        ReadOnly Property DataCount As Integer
        Function BranchItems(path As GH_Path) As IList
        Sub Clear()
    End Interface

    ''' <summary>Branches of items, kept sorted by path.</summary>
    Public Class GH_Structure(Of T)
        Implements IGH_Structure

        ''' <summary>
        ''' T takes no constraint in this stub, unlike Grasshopper, where GH_Structure requires T to
        ''' implement IGH_Goo.
        ''' </summary>
        Private ReadOnly m_data As New SortedDictionary(Of GH_Path, List(Of T))

        Public ReadOnly Property Paths As IList(Of GH_Path) Implements IGH_Structure.Paths
            Get
                Return m_data.Keys.ToList()
            End Get
        End Property

        Public ReadOnly Property PathCount As Integer Implements IGH_Structure.PathCount
            Get
                Return m_data.Count
            End Get
        End Property

        Public ReadOnly Property DataCount As Integer Implements IGH_Structure.DataCount
            Get
                Return m_data.Values.Sum(Function(b) b.Count)
            End Get
        End Property

        Public Function Branch(path As GH_Path) As List(Of T)
            Dim items As List(Of T) = Nothing
            m_data.TryGetValue(path, items)
            Return items
        End Function

        Public Function Branch(index As Integer) As List(Of T)
            Return m_data.Values(index)
        End Function

        Private Function BranchItems(path As GH_Path) As IList Implements IGH_Structure.BranchItems
            Return Branch(path)
        End Function

        Public Function PathExists(path As GH_Path) As Boolean
            Return m_data.ContainsKey(path)
        End Function

        Private Function EnsureBranch(path As GH_Path) As List(Of T)
            Dim items = Branch(path)
            If items Is Nothing Then
                items = New List(Of T)
                m_data.Add(New GH_Path(path), items)
            End If
            Return items
        End Function

        Public Sub Append(item As T, path As GH_Path)
            EnsureBranch(path).Add(item)
        End Sub

        Public Sub AppendRange(items As IEnumerable(Of T), path As GH_Path)
            EnsureBranch(path).AddRange(items.ToList())
        End Sub

        Public Sub Clear() Implements IGH_Structure.Clear
            m_data.Clear()
        End Sub

        ''' <summary>
        ''' The copy gets new branch lists that hold the same item references. Grasshopper's
        ''' Duplicate also duplicates each item, and only its ShallowDuplicate shares them as this
        ''' does.
        ''' </summary>
        Public Function Duplicate() As GH_Structure(Of T)
            Dim copy As New GH_Structure(Of T)
            copy.MergeStructure(Me)
            Return copy
        End Function

        Public Sub MergeStructure(other As GH_Structure(Of T))
            For Each pair In other.m_data.ToList()
                AppendRange(pair.Value, pair.Key)
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(" ", m_data.Select(Function(b) b.Key.ToString() & ": " & String.Join(", ", b.Value)))
        End Function
    End Class

End Namespace
