' Passes its input data tree to its output only after a delay given in milliseconds, less the time
' the document has already spent solving. In blocking mode it sleeps on the solving thread and
' then copies the data. In threaded mode, the first solve clears the output and starts a
' background thread. That thread sleeps, sets a flag and asks the UI thread to expire the
' component, and the next solve sees the flag and copies the data across. The mode is toggled from
' the context menu and is saved and read with the document.
Imports System.Drawing
Imports System.Threading

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO
Imports GH_IO.Serialization

Public Class TimeBuffer
    Inherits GH_Component

#Region "Constructor"
    Public Sub New()
        MyBase.New("Time Buffer", "Buffer",
            "Tries to suspend thread, so the definition takes some more time to compute.",
            "Anemone", "Util")


    End Sub

#End Region

#Region "Identification"
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return GuidsBase.Anemone04.TimeBuffer
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.Buffer
        End Get
    End Property
#End Region

#Region "Methods"

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddGenericParameter("Data", "D", "Data to buffer", GH_ParamAccess.tree)
        pManager.AddIntegerParameter("ms", "ms", "Time span in milliseconds", GH_ParamAccess.item, 100)
    End Sub
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.AddGenericParameter("Data", "D", "Data", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
        MyBase.AppendAdditionalComponentMenuItems(menu)
        Menu_AppendItem(menu, "Multithreaded", AddressOf UseThreadSwitch, True, UseThread)
    End Sub

    ''' <summary>
    ''' Toggles multithreaded mode
    ''' </summary>
    Private Sub UseThreadSwitch()
        UseThread = Not UseThread
        If Not UseThread Then
            Message = ""
            OnDisplayExpired(True)
        End If
    End Sub

#End Region

#Region "I/O"

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
        writer.SetBoolean("UseThread", UseThread)
        Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
        UseThread = reader.GetBoolean("UseThread")
        Return MyBase.Read(reader)
    End Function

#End Region
    ''' <summary>
    ''' Set by the worker thread once its wait has finished, and cleared by the solve that then
    ''' publishes the data.
    ''' </summary>
    Private ThreadInvoke As Boolean
    Private UseThread As Boolean = True

    Private t As Thread = Nothing

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim ms As Integer
        If Not DA.GetData(1, ms) Then Return

        Dim objectSpan = OnPingDocument.ObjectSpan
        Dim waitSpan = TimeSpan.FromMilliseconds(ms)

        If UseThread Then
            ' Subtracting ObjectSpan leaves only the remaining time. For example, 100 ms requested
            ' with 30 ms already spent waits 70 ms, and a zero or negative result means no sleep
            ' at all.
            waitSpan -= objectSpan
            If ThreadInvoke Then
                ThreadInvoke = False
                t = Nothing
                Params.Output(0).ClearData()
                Params.Output(0).AddVolatileDataTree(Params.Input(0).VolatileData)
                Message = ">>>"
            Else
                ' While a thread is still pending, further solves change nothing, so the output
                ' stays empty until the delayed expire arrives.
                If t Is Nothing Then
                    Params.Output(0).ClearData()
                    t = New Thread(AddressOf BufferThread)
                    t.Start(waitSpan)
                    Message = "..."
                End If
            End If
        Else
            Message = ""
            waitSpan -= objectSpan
            If waitSpan > TimeSpan.Zero Then Threading.Thread.Sleep(waitSpan)
            Params.Output(0).ClearData()
            Params.Output(0).AddVolatileDataTree(Params.Input(0).VolatileData)
        End If
    End Sub

    Public Sub BufferThread(ms As TimeSpan)
        If ms > TimeSpan.Zero Then
            Threading.Thread.Sleep(ms)
        End If
        ThreadInvoke = True
        Dim expireAction As Action = AddressOf ExpireComponent
        ' Invoke runs the expire on the main window's thread rather than the worker thread.
        Rhino.RhinoApp.MainApplicationWindow.Invoke(expireAction)
    End Sub

    Private Sub ExpireComponent()
        ExpireSolution(True)
    End Sub

End Class
