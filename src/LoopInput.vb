Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

''' <summary>
''' Opens a loop file that Run Loop runs. Before each round Run Loop writes LoopData and Counter,
''' and the solution sends them to the D outputs and the Counter output.
''' </summary>
Public Class LoopInput
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

#Region "Private Fields"
    ''' <summary>
    ''' Data of the current round, under the stream index as the first path element.
    ''' </summary>
    Friend LoopData As New GH_Structure(Of IGH_Goo)
    ''' <summary>
    ''' Round number shown on the Counter output.
    ''' </summary>
    Friend Counter As Integer = 0
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New("Loop Input", "LoopInput", "Start of a loop file for Run Loop", "Anemone", "Internalized")
    End Sub
#End Region

#Region "IUI Members"
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return GuidsBase.Anemone04.OutOfCoreInput
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.Loop_Inputs
        End Get
    End Property
#End Region

#Region "Register I/O"
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddParameter(New LinkParameter, ">", ">", "Connect to Loop Output", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Counter", "C", "Counter", GH_ParamAccess.item)
        pManager.AddGenericParameter("Data", "D0", "Data to loop", GH_ParamAccess.list)
    End Sub
#End Region

#Region "Solution"
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' D outputs start at index 2, after the link and Counter.
        DataManagement.DispatchInputData(LoopData, DA, 2)
        DA.SetData(1, Counter)
    End Sub
#End Region

#Region "Params"
    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
        ' D outputs are added from index 2 on; the link and Counter stay first.
        Return side = GH_ParameterSide.Output And index > 1
    End Function

    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
        ' More than three outputs means at least two D streams, so one always remains.
        Return side = GH_ParameterSide.Output And index > 1 And Params.Output.Count > 3
    End Function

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
        Naming.FixOutputNicknames(Params, 2)
    End Sub
#End Region

End Class
