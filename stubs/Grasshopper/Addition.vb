' Stand-in for the host (Grasshopper): one of the host's own components, Addition (A + B on
' numbers), for the body of a loop.
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components

    Public Class GH_AdditionComponent
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Addition", "A+B", "Mathematical addition", "Maths", "Operators")
        End Sub

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("a1e0c8b2-5d0f-4c51-9d8e-3f1b2a6c7d10")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
            pManager.AddParameter(New Param_Number, "A", "A", "First item for addition", GH_ParamAccess.item)
            pManager.AddParameter(New Param_Number, "B", "B", "Second item for addition", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
            pManager.AddParameter(New Param_Number, "Result", "R", "Result of addition", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
            Dim a, b As Double
            If Not DA.GetData(0, a) OrElse Not DA.GetData(1, b) Then Return
            DA.SetData(0, a + b)
        End Sub
    End Class

End Namespace
