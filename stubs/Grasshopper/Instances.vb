' Stand-in for the host (Grasshopper in Rhino): the host's singletons, the component server that
' loads plug-ins, and Rhino's main window.
Imports System.Reflection
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper

    Public NotInheritable Class Instances
        Private Shared s_server As GH_ComponentServer
        Private Shared s_editor As GH_DocumentEditor

        Public Shared ReadOnly Property ComponentServer As GH_ComponentServer
            Get
                If s_server Is Nothing Then s_server = New GH_ComponentServer
                Return s_server
            End Get
        End Property

        Public Shared ReadOnly Property DocumentServer As New GH_DocumentServer

        ''' <summary>The editor window; made, with its window handle, on first use.</summary>
        Public Shared ReadOnly Property DocumentEditor As GH_DocumentEditor
            Get
                If s_editor Is Nothing Then
                    s_editor = New GH_DocumentEditor
                    s_editor.CreateControl()
                    Dim handle = s_editor.Handle
                End If
                Return s_editor
            End Get
        End Property

        Public Shared ReadOnly Property ActiveCanvas As GH_Canvas
            Get
                Return DocumentEditor.Canvas
            End Get
        End Property

        Friend Shared Sub RedrawCanvas()
            If s_editor IsNot Nothing Then s_editor.Canvas.Invalidate()
        End Sub
    End Class

    ''' <summary>The editor's window: one canvas.</summary>
    Public Class GH_DocumentEditor
        Inherits Form

        Public ReadOnly Property Canvas As New GH_Canvas With {.Dock = DockStyle.Fill}

        Public Sub New()
            Text = "Grasshopper"
            Controls.Add(Canvas)
        End Sub
    End Class

    ''' <summary>Knows every loaded object type by ComponentGuid, loads plug-ins and keeps the
    ''' search aliases.</summary>
    Public Class GH_ComponentServer
        Private ReadOnly m_types As New Dictionary(Of Guid, Type)
        Private ReadOnly m_aliases As New Dictionary(Of Guid, String)

        Friend Sub New()
            RegisterObjects(GetType(GH_ComponentServer).Assembly)
        End Sub

        Public Function GetAlias(id As Guid) As String
            Dim value As String = Nothing
            Return If(m_aliases.TryGetValue(id, value), value, String.Empty)
        End Function

        Public Sub SetAlias([alias] As String, id As Guid)
            m_aliases(id) = [alias]
        End Sub

        ''' <summary>Loads a plug-in: runs its priority loaders, registers its objects and returns
        ''' its description.</summary>
        Public Function LoadAssembly(path As String) As GH_AssemblyInfo
            Dim plugin = Assembly.LoadFrom(path)
            Dim concrete = plugin.GetTypes().Where(Function(t) Not t.IsAbstract AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing).ToList()
            For Each t In concrete.Where(Function(c) GetType(GH_AssemblyPriority).IsAssignableFrom(c))
                DirectCast(Activator.CreateInstance(t), GH_AssemblyPriority).PriorityLoad()
            Next
            RegisterObjects(plugin)
            Dim info = concrete.FirstOrDefault(Function(c) GetType(GH_AssemblyInfo).IsAssignableFrom(c))
            Return If(info Is Nothing, Nothing, DirectCast(Activator.CreateInstance(info), GH_AssemblyInfo))
        End Function

        Private Sub RegisterObjects(objects As Assembly)
            For Each t In objects.GetTypes()
                If t.IsAbstract OrElse Not GetType(IGH_DocumentObject).IsAssignableFrom(t) OrElse t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                m_types(DirectCast(Activator.CreateInstance(t), IGH_DocumentObject).ComponentGuid) = t
            Next
        End Sub

        ''' <summary>
        ''' An unknown id throws KeyNotFoundException from the dictionary lookup here. Grasshopper's
        ''' EmitObject returns null for a ComponentGuid it does not know.
        ''' </summary>
        Public Function EmitObject(id As Guid) As IGH_DocumentObject
            Return DirectCast(Activator.CreateInstance(m_types(id)), IGH_DocumentObject)
        End Function
    End Class

End Namespace

Namespace Rhino

    Public NotInheritable Class RhinoApp
        ''' <summary>The host's main window; Invoke on it runs work on the UI thread.</summary>
        Public Shared ReadOnly Property MainApplicationWindow As Control
            Get
                Return Grasshopper.Instances.DocumentEditor
            End Get
        End Property
    End Class

End Namespace
