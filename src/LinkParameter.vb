' Defines the text parameter used as the link input, with its own icon and identifier and no
' toolbar entry.
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO
Imports GH_IO.Serialization


''' <summary>
''' Input parameter with the nickname "&lt;" that carries text items; Exposure returns hidden,
''' so it never shows in the toolbar.
''' </summary>
Public Class LinkParameter
    Inherits GH_Param(Of GH_String)

    Public Sub New()
        MyBase.New(New GH_InstanceDescription("<", "<", "Connect to Loop Start", "Params", "Primitive"))
    End Sub

    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.paramiko2
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return GuidsBase.Anemone04.LinkParameter
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)

        MyBase.AppendAdditionalMenuItems(menu)

        ' The base items are cleared right after being added, so the menu holds only the entries
        ' appended below, in this order.
        menu.Items.Clear()

        MyBase.Menu_AppendObjectName(menu)

        Menu_AppendSeparator(menu)

        MyBase.Menu_AppendRuntimeMessages(menu)

        Menu_AppendSeparator(menu)

        ' The wire display chosen here is the WireDisplay value that RenderLinkWire reads when
        ' neither end of a wire is selected.
        MyBase.Menu_AppendWireDisplay(menu)

        MyBase.Menu_AppendDisconnectWires(menu)


    End Sub

End Class
