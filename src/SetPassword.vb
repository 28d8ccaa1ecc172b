Imports Grasshopper.Kernel

''' <summary>
''' Holds a password inside a loop definition. RunLoop's Edit command asks for this text before
''' opening a copy of the definition.
''' </summary>
Public Class SetPassword
    Inherits GH_Component

    Sub New()
        MyBase.New("Password", "Password", "Set password for this loop", "Anemone", "Util")
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return GuidsBase.Anemone04.OutOfCorePassword
        End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.Lock_Loop
        End Get
    End Property

    ''' <summary>
    ''' When placed, it looks for any other component in the document with the same component GUID.
    ''' If one exists, it raises an error on itself, but it is still added.
    ''' </summary>
    Public Overrides Sub AddedToDocument(document As GH_Document)
        For Each obj As IGH_DocumentObject In document.Objects()
            Dim com = TryCast(obj, GH_Component)
            If Not com Is Nothing Then
                If com.InstanceGuid <> MyBase.InstanceGuid Then
                    If com.ComponentGuid = GuidsBase.Anemone04.OutOfCorePassword Then
                        MyBase.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "There can be only one Password in a definition.")
                    End If
                End If
            End If
        Next
        MyBase.AddedToDocument(document)
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        pManager.AddTextParameter("Password", "P", "Password", GH_ParamAccess.item)
    End Sub
    ''' <summary>
    ''' Set from the P input on each solve and persisted by Write and Read. This is how it ends up
    ''' in the definition bytes that RunLoop embeds and compares against.
    ''' </summary>
    Friend pass As String = String.Empty
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        pass = reader.GetString("Password")
        Return MyBase.Read(reader)
    End Function
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        writer.SetString("Password", pass)
        Return MyBase.Write(writer)
    End Function
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)

    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' The password is only stored, never output. Reading it from the input is this component's
        ' entire solution.
        If DA.GetData(0, pass) = False Then Return

    End Sub
End Class
