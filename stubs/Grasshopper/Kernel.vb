' Stand-in for the host (Grasshopper): the kernel's enums, plug-in hooks and the base of every
' object on a canvas, with the solution rules of shared/HOST.md (expiry and solving).
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel

    ''' <summary>
    ''' Grasshopper's GH_SolutionPhase also has Collecting and Failed. This stub has neither, so no
    ''' object here can report a failed solution.
    ''' </summary>
    Public Enum GH_SolutionPhase
        Blank
        Collected
        Computing
        Computed
    End Enum

    ''' <summary>
    ''' Grasshopper's GH_RuntimeMessageLevel also has Blank and Remark. This stub has only these two
    ''' levels.
    ''' </summary>
    Public Enum GH_RuntimeMessageLevel
        Warning
        [Error]
    End Enum

    Public Enum GH_Exposure
        primary
        hidden
    End Enum

    Public Enum GH_ParamAccess
        item
        list
        tree
    End Enum

    Public Enum GH_ParameterSide
        Input
        Output
    End Enum

    Public Enum GH_ParamWireDisplay
        [default]
        faint
        hidden
    End Enum

    Public Enum GH_LoadingInstruction
        Proceed = 0
    End Enum

    ''' <summary>Describes a plug-in to the host.</summary>
    Public MustInherit Class GH_AssemblyInfo
        Public Overridable ReadOnly Property Name As String
        Public Overridable ReadOnly Property Version As String
        Public Overridable ReadOnly Property AuthorName As String
        Public Overridable ReadOnly Property AuthorContact As String
        Public Overridable ReadOnly Property Description As String
        Public Overridable ReadOnly Property Icon As Bitmap
        Public Overridable ReadOnly Property Id As Guid
    End Class

    ''' <summary>Runs when the host loads a plug-in, before its objects are registered.</summary>
    Public MustInherit Class GH_AssemblyPriority
        Public MustOverride Function PriorityLoad() As GH_LoadingInstruction
    End Class

    Public Class GH_InstanceDescription
        Public Sub New(name As String, nickname As String, description As String, category As String, subcategory As String)
            Me.Name = name
            Me.NickName = nickname
            Me.Description = description
            Me.Category = category
            Me.SubCategory = subcategory
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property NickName As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property Category As String
        Public ReadOnly Property SubCategory As String
    End Class

    Public Class GH_SolutionExpiredEventArgs
        Inherits EventArgs
    End Class

    Public Interface IGH_VariableParameterComponent
        Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param
        Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean
        Sub VariableParameterMaintenance()
    End Interface

    Public Interface IGH_DocumentObject
        Inherits GH_ISerializable
        Property Name As String
        Property NickName As String
        Property Description As String
        Property InstanceGuid As Guid
        ReadOnly Property ComponentGuid As Guid
        Property Phase As GH_SolutionPhase
        ReadOnly Property Attributes As IGH_Attributes
        Sub ExpireSolution(recompute As Boolean)
        Function OnPingDocument() As GH_Document
    End Interface

    Public Interface IGH_Attributes
        ReadOnly Property DocObject As IGH_DocumentObject
        ReadOnly Property Parent As IGH_Attributes
        ReadOnly Property InstanceGuid As Guid
        Property Selected As Boolean
        Property Pivot As PointF
        ReadOnly Property Bounds As RectangleF
        ReadOnly Property InputGrip As PointF
        ReadOnly Property OutputGrip As PointF
        Sub RenderToCanvas(canvas As GUI.Canvas.GH_Canvas, channel As GUI.Canvas.GH_CanvasChannel)
        Function RespondToMouseDoubleClick(sender As GUI.Canvas.GH_Canvas, e As GUI.Canvas.GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse
    End Interface

    ''' <summary>What components and parameters share: names, phase, messages, expiry, menus and
    ''' saving.</summary>
    Public MustInherit Class GH_DocumentObject
        Implements IGH_DocumentObject

        Public Event SolutionExpired(sender As Object, e As GH_SolutionExpiredEventArgs)

        Protected m_attributes As IGH_Attributes
        Private ReadOnly m_messages As New List(Of KeyValuePair(Of GH_RuntimeMessageLevel, String))
        Friend m_document As GH_Document
        ''' <summary>The component a parameter belongs to; Nothing for components and top-level parameters.</summary>
        Friend OwnerComponent As GH_Component
        ''' <summary>Source parameters read from an archive and not wired yet.</summary>
        Friend ReadOnly PendingSources As New List(Of Guid)

        Protected Sub New(name As String, nickname As String, description As String, category As String, subcategory As String)
            Me.Name = name
            Me.NickName = nickname
            Me.Description = description
            Me.Category = category
            Me.SubCategory = subcategory
        End Sub

        Public Property Name As String Implements IGH_DocumentObject.Name
        Public Property NickName As String Implements IGH_DocumentObject.NickName
        Public Property Description As String Implements IGH_DocumentObject.Description
        Public Property Category As String
        Public Property SubCategory As String
        Public Property InstanceGuid As Guid = Guid.NewGuid() Implements IGH_DocumentObject.InstanceGuid
        Public Property Phase As GH_SolutionPhase = GH_SolutionPhase.Blank Implements IGH_DocumentObject.Phase
        Public MustOverride ReadOnly Property ComponentGuid As Guid Implements IGH_DocumentObject.ComponentGuid

        Public Overridable ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Public ReadOnly Property Attributes As IGH_Attributes Implements IGH_DocumentObject.Attributes
            Get
                If m_attributes Is Nothing Then CreateAttributes()
                Return m_attributes
            End Get
        End Property

        Public MustOverride Sub CreateAttributes()

        ''' <summary>Output parameters whose data expiry clears and whose recipients it expires.</summary>
        Friend MustOverride ReadOnly Property OutputParams As IEnumerable(Of IGH_Param)

        Friend ReadOnly Property TopLevelObject As GH_DocumentObject
            Get
                Return If(OwnerComponent, Me)
            End Get
        End Property

        Public Overridable Sub AddedToDocument(document As GH_Document)
        End Sub

        Public Function OnPingDocument() As GH_Document Implements IGH_DocumentObject.OnPingDocument
            If OwnerComponent IsNot Nothing Then Return OwnerComponent.OnPingDocument()
            Return m_document
        End Function

#Region "Solution"
        ''' <summary>Rule 1: an object that is not expired yet turns Blank, loses its messages and
        ''' output data, raises SolutionExpired and expires every recipient; its own inputs keep
        ''' their data. Rule 3: recompute outside a solution solves the document at once.</summary>
        Public Sub ExpireSolution(recompute As Boolean) Implements IGH_DocumentObject.ExpireSolution
            If Phase = GH_SolutionPhase.Blank Then Return
            Phase = GH_SolutionPhase.Blank
            m_messages.Clear()
            Dim outputs = OutputParams.ToList()
            For Each output In outputs
                output.ClearData()
            Next
            RaiseEvent SolutionExpired(Me, New GH_SolutionExpiredEventArgs)
            For Each output In outputs
                For Each recipient In output.Recipients.ToList()
                    Dim owner = DirectCast(recipient, GH_DocumentObject).OwnerComponent
                    If owner Is Nothing Then
                        recipient.ExpireSolution(False)
                    Else
                        recipient.ClearData()
                        owner.ExpireSolution(False)
                    End If
                Next
            Next
            Dim doc = OnPingDocument()
            If recompute AndAlso doc IsNot Nothing AndAlso Not doc.SolutionRunning Then doc.NewSolution(False)
        End Sub

        Public MustOverride Sub CollectData()
        Public MustOverride Sub ComputeData()

        Friend Sub Solve()
            CollectData()
            ComputeData()
        End Sub
#End Region

#Region "Messages and display"
        Public Sub AddRuntimeMessage(level As GH_RuntimeMessageLevel, text As String)
            m_messages.Add(New KeyValuePair(Of GH_RuntimeMessageLevel, String)(level, text))
        End Sub

        ''' <summary>The messages of one level, for the host to show.</summary>
        Public Function RuntimeMessages(level As GH_RuntimeMessageLevel) As IList(Of String)
            Return m_messages.Where(Function(m) m.Key = level).Select(Function(m) m.Value).ToList()
        End Function

        Friend Sub ClearRuntimeMessages()
            m_messages.Clear()
        End Sub

        Public Sub OnDisplayExpired(redraw As Boolean)
            If redraw Then Instances.RedrawCanvas()
        End Sub

        ''' <summary>The stand-in keeps no undo history.</summary>
        Public Sub RecordUndoEvent(name As String)
        End Sub
#End Region

#Region "Menus"
        ''' <summary>The host's context menu of this object.</summary>
        Public Function CreateContextMenu() As ToolStripDropDown
            Dim menu As New ContextMenuStrip
            AppendMenuItems(menu)
            Return menu
        End Function

        Protected MustOverride Sub AppendMenuItems(menu As ToolStripDropDown)

        Public Shared Function Menu_AppendItem(menu As ToolStripDropDown, text As String, click As EventHandler) As ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, True, False)
        End Function

        Public Shared Function Menu_AppendItem(menu As ToolStripDropDown, text As String, click As EventHandler, enabled As Boolean) As ToolStripMenuItem
            Return Menu_AppendItem(menu, text, click, enabled, False)
        End Function

        Public Shared Function Menu_AppendItem(menu As ToolStripDropDown, text As String, click As EventHandler, enabled As Boolean, checked As Boolean) As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(text) With {.Enabled = enabled, .Checked = checked}
            If click IsNot Nothing Then AddHandler item.Click, click
            menu.Items.Add(item)
            Return item
        End Function

        Public Shared Function Menu_AppendItem(menu As ToolStripDropDown, text As String, click As EventHandler, icon As Image) As ToolStripMenuItem
            Dim item = Menu_AppendItem(menu, text, click)
            item.Image = icon
            Return item
        End Function

        Public Shared Sub Menu_AppendSeparator(menu As ToolStripDropDown)
            menu.Items.Add(New ToolStripSeparator)
        End Sub

        ''' <summary>A text box item: its key presses go to keyDown, each change of its text to textChanged.</summary>
        Public Shared Function Menu_AppendTextItem(menu As ToolStripDropDown, text As String, keyDown As KeyEventHandler,
                                                   textChanged As GH_MenuTextBox.TextChangedEventHandler, lockOnFocus As Boolean) As GH_MenuTextBox
            Dim box As New GH_MenuTextBox With {.Text = text}
            If keyDown IsNot Nothing Then AddHandler box.KeyDown, keyDown
            If textChanged IsNot Nothing Then AddHandler box.TextChanged, Sub(sender, e) textChanged(box, box.Text)
            menu.Items.Add(box)
            Return box
        End Function

        ''' <summary>The nickname in a text box; editing it renames the object.</summary>
        Protected Sub Menu_AppendObjectName(menu As ToolStripDropDown)
            Dim box As New ToolStripTextBox With {.Text = NickName}
            AddHandler box.TextChanged, Sub(sender, e) NickName = box.Text
            menu.Items.Add(box)
        End Sub

        Protected Sub Menu_AppendRuntimeMessages(menu As ToolStripDropDown)
            For Each message In m_messages
                Menu_AppendItem(menu, message.Key.ToString() & ": " & message.Value, Nothing, False)
            Next
        End Sub
#End Region

#Region "Archive"
        Public Overridable Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
            writer.SetGuid("InstanceGuid", InstanceGuid)
            writer.SetString("Name", Name)
            writer.SetString("NickName", NickName)
            ' This stub stores the pivot as whole numbers, because CInt rounds half to even (12.5
            ' gives 12). Grasshopper keeps the pivot as a floating-point PointF.
            writer.SetInt32("PivotX", CInt(Attributes.Pivot.X))
            writer.SetInt32("PivotY", CInt(Attributes.Pivot.Y))
            Return True
        End Function

        Public Overridable Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
            InstanceGuid = reader.GetGuid("InstanceGuid")
            Name = reader.GetString("Name")
            NickName = reader.GetString("NickName")
            Attributes.Pivot = New PointF(reader.GetInt32("PivotX"), reader.GetInt32("PivotY"))
            Return True
        End Function
#End Region

    End Class

End Namespace
