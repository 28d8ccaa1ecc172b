Imports Grasshopper.Kernel

Public Module Naming

    ''' <summary>
    ''' Fix nicknames when the number of data outputs changed
    ''' </summary>
    ''' <param name="params">Grasshopper Parameter server</param>
    ''' <param name="first">Index from we start renaming</param>
    Public Sub FixOutputNicknames(ByRef params As GH_ComponentParamServer, first As Integer)
        ' Only nicknames made of "D" plus an integer are rewritten, to "D" plus their offset from
        ' first. For example, first = 2 turns ports 2, 3, 4 into D0, D1, D2. A custom name between
        ' them keeps its slot, so numbering can skip, as in D0, X, D2.
        For i As Integer = first To params.Output.Count - 1 Step 1
            Dim nickName = params.Output(i).NickName
            If nickName.Length > 0 AndAlso nickName.Chars(0) = "D" Then
                nickName = nickName.Remove(0, 1)
                Dim number As Integer = 0
                If Integer.TryParse(nickName, number) Then
                    params.Output(i).NickName = "D" & (i - first)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fix nicknames when the number of data inputs changed
    ''' </summary>
    ''' <param name="params">Grasshopper Parameter server</param>
    ''' <param name="first">Index from we start renaming</param>
    Public Sub FixInputNicknames(ByRef params As GH_ComponentParamServer, first As Integer)
        ' Same rule as for outputs, applied to the input ports.
        For i As Integer = first To params.Input.Count - 1 Step 1
            Dim nickName = params.Input(i).NickName
            If nickName.Length > 0 AndAlso nickName.Chars(0) = "D" Then
                nickName = nickName.Remove(0, 1)
                Dim number As Integer = 0
                If Integer.TryParse(nickName, number) Then
                    params.Input(i).NickName = "D" & (i - first)
                End If
            End If
        Next
    End Sub
End Module
