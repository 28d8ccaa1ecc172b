' Gathers what one round of a loop file produces. Each solve empties LoopData, merges every D
' input from index 2 on into it, and reads Exit into ExitLoop. Both fields are Friend and keep
' their values until the next solve, so they must be read after the solution has run. The link at
' index 0 and Exit at index 1 are fixed; the Params members let D inputs be added or removed only
' after them.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

''' <summary>
''' Closes a loop file that Run Loop runs. After each round Run Loop reads the merged D inputs in
''' LoopData and the Exit value in ExitLoop.
''' </summary>
Public Class LoopOutput
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

#Region "Private Fields"
    ''' <summary>
    ''' Data of the D inputs, under the stream index as the first path element.
    ''' </summary>
    Friend LoopData As New GH_Structure(Of IGH_Goo)
    ''' <summary>
    ''' If Exit yields no item, GetData fails and the value from the previous solve stays.
    ''' </summary>
    Friend ExitLoop As Boolean = False
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New("Loop Output", "LoopOutput", "End of a loop file for Run Loop", "Anemone", "Internalized")
    End Sub
#End Region

#Region "IUI Members"
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return GuidsBase.Anemone04.OutOfCoreOutput
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.Loop_Outputs
        End Get
    End Property
#End Region

#Region "Register I/O"
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        ' Index 0, the input that Loop Input's ">" output is wired to.
        pManager.AddParameter(New LinkParameter)
        pManager.AddBooleanParameter("Exit", "E", "Set to true to exit the loop", GH_ParamAccess.item, False)
        pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.list)

        ' Optional, so an unwired Exit raises no missing-input message and falls back to its
        ' default False.
        Params.Input(1).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    End Sub
#End Region

#Region "Solution"
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' Emptied first so LoopData holds only this round's D inputs.
        LoopData.Clear()
        ' Index 2 skips the link and Exit, so only D inputs are merged.
        DataManagement.MergeInputData(LoopData, DA, 2, Me)
        DA.GetData(1, ExitLoop)
    End Sub
#End Region

#Region "Params"
    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
        ' D inputs are added from index 2 on; the link and Exit stay first.
        Return side = GH_ParameterSide.Input And index > 1
    End Function

    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
        ' With the link, Exit and one D input, Count is 3, so the last D input can never be
        ' removed.
        Return side = GH_ParameterSide.Input And index > 1 And Params.Input.Count > 3
    End Function

    ''' <summary>
    ''' Every added input is a generic list parameter, like the first D input.
    ''' </summary>
    Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
        Return New Param_GenericObject With {
            .Name = "Data",
            .NickName = "D0",
            .Access = GH_ParamAccess.list
        }
    End Function

    Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
        Return True
    End Function

    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
        ' Called with 2, so only the nicknames of the D inputs are maintained.
        Naming.FixInputNicknames(Params, 2)
    End Sub
#End Region

End Class
