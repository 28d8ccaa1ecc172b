' Grasshopper component that starts a loop: on the first pass, while Counter is 0, it merges every
' data input from index 3 on into one tree whose first path element names the source input, then
' splits that tree back out to the matching data outputs. On later passes it splits the tree fed
' back into input 0 the same way. Output 0 must reach exactly one recipient, and output 1 carries
' the counter. Data input i pairs with output i - 1, and the variable-parameter methods keep
' counts and names aligned. Clicked is raised by a double click, by removing an input, or when a
' source of the trigger or data inputs goes blank.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Public Class loopStart_OBSOLETE_02
	Inherits GH_Component
	Implements IGH_VariableParameterComponent
	
	Sub New()
		MyBase.New("Loop Start", "Loop Start", _
		           "Start the loop with this one. Double click to rerun.", _
		           "Anemone", "Util")
		' Hooks expiry so reactionExp can check the upstream sources each time this component
		' expires.
		AddHandler MyBase.SolutionExpired, AddressOf reactionExp
	End Sub
	
	Public Overrides Sub CreateAttributes()
		Me.m_attributes = New loopStartAttributes_OBSOLETE_02(Me)
	End Sub
	
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property
	
	Protected Overrides ReadOnly Property Internal_Icon_24x24 As System.Drawing.Bitmap
		Get
			Return My.Resources.ik1
		End Get
	End Property

	Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
		' Input 0 takes the fed-back tree; the leading element of each of its paths picks the data
		' output that branch goes to.
		pManager.AddGenericParameter("", "", "Please leave this one alone, don't input anything.", GH_ParamAccess.tree)
		pManager.AddIntegerParameter("Repeat", "N", "Number of repeats", GH_ParamAccess.item, 0)
		pManager.AddGenericParameter("Trigger", "T", "If you want trigger loop to restart", GH_ParamAccess.tree)
		pManager.AddGenericParameter("Data_0", "D0", "Data to loop", GH_ParamAccess.tree)
		
		pManager(0).Optional = True
		pManager(1).Optional = True
		pManager(2).Optional = True
		pManager(3).Optional = True
	End Sub

	Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
		pManager.AddGenericParameter(">>>", ">>>", "Connect with the Loop End", GH_ParamAccess.item)
		pManager.AddTextParameter("0", "0", "Counter", GH_ParamAccess.item)
		pManager.AddGenericParameter("Data_0", "D0", "Data to loop", GH_ParamAccess.tree)
	End Sub

	Public Shared ReadOnly Property LoopStartID As Guid
		Get
			Return GuidsBase.Anemone02.loopStart
		End Get
	End Property
	
	Public Overrides ReadOnly Property ComponentGuid As Guid
		Get
			Return LoopStartID
		End Get
	End Property
	
	''' <summary>
	''' Counter 0 selects the first pass, which reads the data inputs; any other value makes
	''' SolveInstance read input 0 instead.
	''' </summary>
	Friend Property Counter As Integer = 0
	Friend Property StartData As New GH_Structure(Of IGH_Goo)
	Friend Property loopNumber As Integer
	Friend Property Clicked As Boolean
	
	Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
		
		' With no recipient or several on output 0, the solution stops with a warning before any
		' output is set.
		If Params.Output(0).Recipients.Count = 0 Then
			AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please connect Loop End with Loop Start.")
			Return
		Else If Params.Output(0).Recipients.Count > 1 Then
			AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please connect Loop Start with only one (eins, uno, un, so, jeden) Loop End.")
			Return
		End If
		
		DA.GetData(1, loopNumber)
		
		' StartData persists across solutions, so it is emptied before the merge appends to it.
		StartData.Clear()
		
		If Counter = 0 Then
			mergeInputData(StartData, DA, 3)
			
			If StartData IsNot Nothing Then
				' firstInd 2 sends leading element 0 (from input 3, Data_0) to output 2, keeping
				' data input i paired with output i - 1.
				dispatchInputData(StartData, DA, 2)
			End If
			
		Else
			
			Dim loopData As GH_Structure(Of IGH_Goo) = Nothing
			DA.GetDataTree(0, loopData)
			
			If loopData IsNot Nothing Then
				dispatchInputData(loopData, DA, 2)
			End If
		End If

		DA.SetData(1, Counter)
		
		' Naming output 1 after the counter shows the current pass on the canvas.
		Params.Output(1).Name = Counter
		Params.Output(1).NickName = Counter
	End Sub
	
	''' <summary>
	''' Groups consecutive paths that share a first element, cuts that element off, and writes each
	''' group as one tree to output firstInd plus that element. With firstInd 2, paths {0;0}, {0;1},
	''' {1;0} put {0} and {1} on output 2 and {0} on output 3. Paths with the same leading element
	''' must be adjacent, and an empty tree sets no output.
	''' </summary>
	Private Sub dispatchInputData(ByRef struct As GH_Structure(Of IGH_Goo), ByRef da As IGH_DataAccess, ByVal firstInd As Integer)
		
		Dim strOut As New GH_Structure(Of IGH_Goo)
		Dim curInd As Integer = If(struct.PathCount > 0, struct.Paths(0).Dimension(0), 0)
	
		For I As Integer = 0 To struct.PathCount - 1
			Dim path As New GH_Path(struct.Paths(I))
			Dim simplePath As New GH_Path(path)
			
			' A new leading element flushes the group gathered so far; the I > 0 guard keeps the
			' first path from flushing an empty group.
			If simplePath.Dimension(0) <> curInd And I > 0 Then
				da.SetDataTree((firstInd + curInd), strOut)
				curInd = simplePath.Dimension(0)
				strOut.Clear()
			End If
				
			path = path.CullFirstElement()
			
			strOut.AppendRange(struct.Branch(simplePath), path)
			
			' The last path flushes whatever group is still open.
			If I = struct.PathCount - 1 Then
				da.SetDataTree((firstInd + curInd), strOut)
			End If			
		Next
	End Sub
	
	''' <summary>
	''' Prefixes every path of each input from firstInd on with that input's offset from firstInd,
	''' so with firstInd 3 input 4's path {0;2} becomes {1;0;2}; dispatchInputData strips that
	''' prefix again.
	''' </summary>
	Private Sub mergeInputData(ByRef struct As GH_Structure(Of IGH_Goo), ByRef da As IGH_DataAccess, ByVal firstInd As Integer)
		
		For I As Integer = firstInd To Params.Input.Count - 1
			Dim Data As GH_Structure(Of IGH_Goo) = Nothing
			da.GetDataTree(I, Data)
			
			If Data IsNot Nothing Then
				For j As Integer = 0 To Data.PathCount - 1
					Dim path As New GH_Path(Data.Paths(j))
					path = path.PrependElement((I - firstInd))
					struct.AppendRange(Data.Branch(j), path)
				Next
			Else
				' No tree counts as an empty one, which adds no path.
				Data = New GH_Structure(Of IGH_Goo)
				For j As Integer = 0 To Data.PathCount - 1
					Dim path As New GH_Path(Data.Paths(j))
					path = path.PrependElement((I - firstInd))
					struct.Paths.Add(path)
				Next
			End If
		Next
	End Sub
	
	''' <summary>
	''' Sets Clicked when any source of input 2 onward is in the Blank solution phase at the moment
	''' this component expires.
	''' </summary>
	Private Sub reactionExp(sender As Object, e As GH_SolutionExpiredEventArgs)
		
		If Params.Input.Count > 0 Then
			For i As Integer = 2 To Params.Input.Count - 1
				For j As Integer = 0 To Params.Input(i).SourceCount - 1
					If Params.Input(i).Sources(j).Phase = GH_SolutionPhase.Blank Then Clicked = True
				Next
			Next
		End If
	End Sub
	
	''' <summary>
	''' Inputs may only be appended after the last one, and outputs are never inserted directly,
	''' since CreateParameter adds the paired output.
	''' </summary>
	Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
		If side = GH_ParameterSide.Output Then Return False
		If index < Params.Input.Count Then Return False
		Return True
	End Function
	
	''' <summary>
	''' Only the last input can be removed, and never one below index 4, so the fixed inputs and
	''' Data_0 remain.
	''' </summary>
	Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
		If side = GH_ParameterSide.Output Then Return False
		If index < Params.Input.Count - 1 Then Return False
		If index < 4 Then Return False
		Return True
	End Function
	
	Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
        ' Each data output sits one index below its input, so adding input i also adds output i - 1.
        Params.RegisterOutputParam(New Param_GenericObject(), index - 1)
		Dim param As New Param_GenericObject
		' An empty nickname marks the new input for VariableParameterMaintenance to name.
		param.NickName = String.Empty
		Return param
	End Function
	
	Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
		' Removing an input resets the counter and sets Clicked, then drops the paired output at
		' index - 1.
		Counter = 0
		Clicked = True
		Params.UnregisterOutputParameter(Params.Output(index - 1))
		Return True
	End Function
	
	Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
		'Name
		For i As Integer = 3 To Params.Input.Count - 1
			Dim p As IGH_Param = Params.Input(i)
			If p.NickName = String.Empty Then
				' The number comes from the input count, not from i, which fits only because
				' inputs are appended last: with five inputs the new one becomes D1 and Data_1.
				p.NickName = "D" + (Params.Input.Count - 4).ToString()
				p.Name = "Data_" + (Params.Input.Count - 4).ToString()
			End If
			
			p.Description = "Data to loop"
			p.Access = GH_ParamAccess.tree
			p.Optional = True
		Next
		
		' Outputs should number one fewer than inputs; RepairParameterMatching returns at once
		' when they already do.
		If Params.Output.Count <> Params.Input.Count Then
			RepairParameterMatching()
		End If
		
		' From output 3 on, output i copies the names of input i + 1; output 2 keeps its
		' registered Data_0 names.
		For i As Integer = 3 To Params.Output.Count - 1
			Params.Output(i).Name = Params.Input(i + 1).Name
			Params.Output(i).NickName = Params.Input(i + 1).NickName
			Params.Output(i).Description = "Data to loop"
		Next
	End Sub
	
	Private Sub RepairParameterMatching()
		If Params.Output.Count + 1 = Params.Input.Count Then Return
		' Adds or removes outputs at the end until there is one fewer than inputs, then reruns
		' maintenance to name them; its nested call to repair returns early because the counts now
		' match.
		Do Until Params.Output.Count + 1 = Params.Input.Count
			If Params.Output.Count + 1 < Params.Input.Count Then
                Params.RegisterOutputParam(New Param_GenericObject())
			Else
				Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
			End If
		Loop
		Me.VariableParameterMaintenance()
	End Sub
End Class

Public Class loopStartAttributes_OBSOLETE_02
	Inherits GH_ComponentAttributes
	
	Public Sub New(owner As loopStart_OBSOLETE_02)
		MyBase.New(owner)
	End Sub
	
	Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        ' Only a double click inside the component body sets Clicked and forces a new solution;
        ' clicks elsewhere are left unhandled.
        If MyBase.ContentBox.Contains(e.CanvasLocation) Then
			Dim loopStart = CType(MyBase.Owner, loopStart_OBSOLETE_02)
			loopStart.Clicked = True
            loopStart.ExpireSolution(True)
            Return GH_ObjectResponse.Handled
        End If
        Return GH_ObjectResponse.Ignore
    End Function
	
End Class
