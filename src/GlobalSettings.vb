' Holds shared state for the loop components: the text used for hidden nicknames and a tray icon
' for stopping loops. SetupInterruptIcon shows the icon and its balloon tip only when it is not
' already visible.
Imports System.Drawing
Imports System.Windows.Forms

Module GlobalSettings

    Public Const InvisibleNickName = "<hidden>"

    Public WithEvents InterruptIcon As New NotifyIcon With {
     .Text = "Double click to interrupt looping.",
     .Icon = My.Resources.stopena
}

    Public Sub SetupInterruptIcon()
        If Not InterruptIcon.Visible Then
            InterruptIcon.Visible = True
            InterruptIcon.BalloonTipIcon = ToolTipIcon.Info
            InterruptIcon.BalloonTipText = "Double click here to pause all of the Loop Ends."
            InterruptIcon.BalloonTipTitle = "Anemone safe mode."
            InterruptIcon.ShowBalloonTip(3000)
        End If
    End Sub

    ''' <summary>
    ''' Pauses every classic Loop End in the open documents.
    ''' </summary>
    Private Sub InterruptIcon_DoubleClick(sender As Object, e As EventArgs) Handles InterruptIcon.DoubleClick
        For Each document In Grasshopper.Instances.DocumentServer
            For Each loopEnd In document.Objects.OfType(Of ClassicLoopEnd)()
                loopEnd.pause = True
                ' Setting pause alone changes nothing until the component solves again, so each
                ' Loop End is expired with recompute to act on the flag at once.
                loopEnd.ExpireSolution(True)
            Next
        Next
    End Sub
End Module
