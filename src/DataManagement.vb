Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

''' <summary>
''' In these structures the first path element names a parameter slot: the merge helpers write it,
''' and the dispatch helpers read it back to pick the output.
''' </summary>
Module DataManagement
    ''' <summary>
    ''' Records one iteration of data 
    ''' </summary>
    ''' <param name="Anydata">Data to be recorded (gh_Structure)</param>
    ''' <param name="RecData">Structure to record</param>
    ''' <param name="Counter">Iteration counter (Integer)</param>
    ''' <remarks></remarks>
    Public Sub RecordData(ByRef Anydata As Grasshopper.Kernel.Data.GH_Structure(Of IGH_Goo), ByRef RecData As GH_Structure(Of IGH_Goo), Counter As Integer)

        Dim pth, npth As GH_Path, di As Integer


        'duplicate data
        Dim dataCopy As GH_Structure(Of IGH_Goo) = Anydata.Duplicate

        ' Puts the iteration counter right after the leading slot element. With Counter 7, path
        ' {2;5;1} becomes {2;7;5;1}, which keeps each iteration's data apart.
        For i As Integer = 0 To dataCopy.Paths.Count - 1
            pth = New GH_Path(dataCopy.Paths(i))
            ' Keeps an unchanged copy of the path, because the branch is read under its old path
            ' while pth gets rewritten.
            npth = New GH_Path(dataCopy.Paths(i))

            di = pth.Dimension(0)
            pth = pth.CullFirstElement
            pth = pth.PrependElement(Counter)
            pth = pth.PrependElement(di)


            If Not IsNothing(dataCopy) Then
                ' A path that already exists is skipped, so recording the same counter twice adds
                ' nothing.
                If Not RecData.PathExists(pth) Then
                    RecData.AppendRange(dataCopy.Branch(npth), pth)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Substitutes the whole current contents of a data area with a data structure
    ''' </summary>
    ''' <param name="struct">The data structure</param>
    ''' <param name="da">IGH_DataAccess object from the component being called</param>
    ''' <param name="firstInd">First index in the data access that we will be writing to</param>
    ''' <remarks></remarks>
    Public Sub DispatchInputData(ByRef struct As GH_Structure(Of IGH_Goo), ByRef da As IGH_DataAccess, firstInd As Integer)
        ' A missing structure leaves every output untouched.
        If struct Is Nothing Then
            Exit Sub
        End If

        Dim curInd As Integer
        Dim strOut As New GH_Structure(Of IGH_Goo)

        'start outer cycle
        curInd = If(struct.PathCount > 0, struct.Paths(0).Dimension(0), 0)

        ' Branches are grouped by their leading element, and that element is dropped. When the
        ' element changes, the finished group goes to output firstInd + element. Example with
        ' firstInd 2: {0;0}, {0;1} and {1;0} send {0} and {1} to output 2 and {0} to output 3.
        For i As Integer = 0 To struct.PathCount - 1
            Dim btemp As New GH_Path(struct.Paths(i))
            Dim curPath As New GH_Path(btemp)
            btemp = btemp.CullFirstElement

            ' A group is only written once the index changes, so the last group needs its own
            ' write.
            If Not (curPath.Dimension(0) = curInd) And i > 0 Then
                da.SetDataTree(firstInd + curInd, strOut)
                curInd = curPath.Dimension(0)
                strOut.Clear()
            End If

            strOut.AppendRange(struct.Branch(curPath), btemp)

            If i = struct.PathCount - 1 Then
                da.SetDataTree(firstInd + curInd, strOut)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Dispatches output according to the provided parameter mapping
    ''' </summary>
    ''' <param name="struct">Data to be dispatched</param>
    ''' <param name="da">IGH_DataAccess from the component</param>
    ''' <param name="map">Mapping list</param>
    ''' <remarks></remarks>
    Public Sub DispatchWithMap(ByRef struct As GH_Structure(Of IGH_Goo), ByRef da As IGH_DataAccess, map As MappingList)

        Dim curInd As Integer
        Dim strOut As New GH_Structure(Of IGH_Goo)

        'start outer cycle
        curInd = 0

        'for every deployment
        For i As Integer = 0 To map.Count - 1
            ' A Target of -1 means the entry has no output, so nothing is sent.
            With map.Item(i)
                'check if the deployment exists
                If .Target <> -1 Then
                    'clear temporary structure
                    strOut.Clear()
                    'pass every path
                    For Each pth As GH_Path In struct.Paths
                        'if the path leads to the source
                        If pth.Indices(0) = .Source - 2 Then
                            'push trunk (tree level above source) to strOut
                            Dim btemp As GH_Path = pth.CullFirstElement
                            ' Only branches whose leading element is Source - 2 are taken. With
                            ' Source 3, that is leading element 1, and it is removed before the
                            ' branch is sent to Target.
                            strOut.AppendRange(struct.Branch(pth), btemp)
                        End If
                    Next
                    'dispatch strOut to data access
                    da.SetDataTree(.Target, strOut)
                End If
            End With

        Next

    End Sub

    ''' <summary>
    ''' Merges data into input structure beginning from specified index.
    ''' </summary>
    ''' <param name="struct">Input structure</param>
    ''' <param name="da">IGH_DataAccess object from the component being called</param>
    ''' <param name="firstInd">First index in the data access that we will be accessing from</param>
    ''' <param name="owner">Owner component</param>
    ''' <remarks>Works well with specified owner param registry.</remarks>
    Public Sub MergeInputData(ByRef struct As GH_Structure(Of IGH_Goo), ByRef da As IGH_DataAccess, firstInd As Integer, owner As GH_Component)
        Dim tmp As GH_Structure(Of IGH_Goo) = Nothing
        Dim newPath As GH_Path

        ' Input h goes under leading element h - firstInd. With firstInd 2, input 4 at path {0;3}
        ' becomes {2;0;3}.
        For h = firstInd To owner.Params.Input.Count - 1
            'get data
            tmp = Nothing
            ' tmp is reset before each read, so a read that fails does not reuse the previous
            ' input's tree.
            da.GetDataTree(Of IGH_Goo)(h, tmp)

            'Is there any data?
            If Not IsNothing(tmp) Then

                'Add path and merge
                If tmp.PathCount > 0 Then
                    'Add branches
                    For i As Integer = 0 To tmp.PathCount - 1
                        newPath = New GH_Path(tmp.Paths(i))
                        newPath = newPath.PrependElement(h - firstInd)
                        struct.AppendRange(tmp.Branch(i), newPath)
                    Next
                Else
                    'Add single null item if no data available
                    newPath = New GH_Path(0)
                    newPath = newPath.PrependElement(h - firstInd)
                    struct.Append(Nothing, newPath)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges data into input structure beginning from specified index.
    ''' </summary>
    ''' <param name="struct">Input structure</param>
    ''' <param name="firstInd">First index in the data access that we will be accessing from</param>
    ''' <param name="owner">Owner component</param>
    ''' <remarks>Works well with specified owner param registry.</remarks>
    Public Sub MergeInputData(ByRef struct As GH_Structure(Of IGH_Goo), firstInd As Integer, owner As GH_Component)
        Dim tmp As GH_Structure(Of IGH_Goo) = Nothing
        Dim newPath As GH_Path

        ' This overload reads each parameter's VolatileData directly, so it does not need an
        ' IGH_DataAccess.
        For h = firstInd To owner.Params.Input.Count - 1
            'get data
            tmp = owner.Params.Input(h).VolatileData

            'Is there any data?
            If Not IsNothing(tmp) Then

                'Add path and merge
                If tmp.PathCount > 0 Then
                    'Add branches
                    For i As Integer = 0 To tmp.PathCount - 1
                        newPath = New GH_Path(tmp.Paths(i))
                        newPath = newPath.PrependElement(h - firstInd)
                        struct.AppendRange(tmp.Branch(i), newPath)
                    Next
                Else
                    'Add single null item if no data available
                    newPath = New GH_Path(0)
                    newPath = newPath.PrependElement(h - firstInd)
                    struct.Append(Nothing, newPath)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges data into input structure according to mapping list.
    ''' </summary>
    ''' <param name="struct">Output structure</param>
    ''' <param name="owner">Owner component</param>
    ''' <param name="map">Mapping list</param>
    ''' <remarks></remarks>
    Public Sub MergeWithMap(ByRef struct As GH_Structure(Of IGH_Goo), owner As GH_Component, map As MappingList)
        'for each item in mapping list
        For i As Integer = 0 To map.Count - 1
            With map.Item(i)

                'if there is no source just add a path and null
                If .Source = -1 Then
                    ' An entry with no source still takes up its slot, holding a single Nothing.
                    ' With Target 3, that is path {1;0}.
                    Dim npb As New GH_Path(.Target - 2, 0)
                    struct.Append(Nothing, npb)
                Else
                    'otherwise, merge data with offset of 1 (aka. each list at a time)
                    Dim tmp As GH_Structure(Of IGH_Goo) = owner.Params.Input.Item(.Source).VolatileData

                    If Not IsNothing(tmp) Then
                        If tmp.PathCount > 0 Then
                            For j As Integer = 0 To tmp.PathCount - 1

                                Dim pth As New GH_Path(tmp.Paths(j))
                                ' Mapped data goes under leading element Target - 2, the same
                                ' offset the dispatch step uses to find it again.
                                pth = pth.PrependElement(.Target - 2)
                                struct.AppendRange(tmp.Branch(j), pth)
                            Next
                        Else
                            Dim npb As New GH_Path(0)
                            npb = npb.PrependElement(.Target - 2)
                            struct.Append(Nothing, npb)
                        End If
                    End If
                End If
            End With
        Next
    End Sub

End Module
