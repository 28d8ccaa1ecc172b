' Sets up plugin-level behaviour with Grasshopper when the assembly loads, and describes the
' assembly to it. Loading gives one shared short alias to seven component identifiers from
' GuidsBase.Anemone04, skipping any that already have an alias. descript supplies the name, icon,
' identifier and description that Grasshopper shows for the assembly.
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Public Class Loading
    Inherits GH_AssemblyPriority

    ''' <summary>
    ''' Each block reads the current alias first and sets one only when none exists, so an alias
    ''' that is already assigned stays in place. All seven identifiers receive the same text.
    ''' </summary>
    Public Overrides Function PriorityLoad() As GH_LoadingInstruction

        ' If the component server is not available yet, no alias is set at all.
        If Instances.ComponentServer IsNot Nothing Then
            If Instances.ComponentServer.GetAlias(GuidsBase.Anemone04.ClassicLoopEnd) = String.Empty Then
                Instances.ComponentServer.SetAlias("Ane", GuidsBase.Anemone04.ClassicLoopEnd)
            End If

            If Instances.ComponentServer.GetAlias(GuidsBase.Anemone04.ClassicLoopStart) = String.Empty Then
                Instances.ComponentServer.SetAlias("Ane", GuidsBase.Anemone04.ClassicLoopStart)
            End If

            If Instances.ComponentServer.GetAlias(GuidsBase.Anemone04.OutOfCoreInput) = String.Empty Then
                Instances.ComponentServer.SetAlias("Ane", GuidsBase.Anemone04.OutOfCoreInput)
            End If

            If Instances.ComponentServer.GetAlias(GuidsBase.Anemone04.OutOfCoreOutput) = String.Empty Then
                Instances.ComponentServer.SetAlias("Ane", GuidsBase.Anemone04.OutOfCoreOutput)
            End If

            If Instances.ComponentServer.GetAlias(GuidsBase.Anemone04.OutOfCoreLoop) = String.Empty Then
                Instances.ComponentServer.SetAlias("Ane", GuidsBase.Anemone04.OutOfCoreLoop)
            End If

            If Instances.ComponentServer.GetAlias(GuidsBase.Anemone04.SpeedyLoopEnd) = String.Empty Then
                Instances.ComponentServer.SetAlias("Ane", GuidsBase.Anemone04.SpeedyLoopEnd)
            End If

            If Instances.ComponentServer.GetAlias(GuidsBase.Anemone04.SpeedyLoopStart) = String.Empty Then
                Instances.ComponentServer.SetAlias("Ane", GuidsBase.Anemone04.SpeedyLoopStart)
            End If

        End If

    End Function
End Class

''' <summary>
''' Holds assembly metadata read by Grasshopper; every property returns a fixed value.
''' </summary>
Public Class descript
    Inherits GH_AssemblyInfo
    Public Overrides ReadOnly Property Name As String
        Get
            Return "Anemone"
        End Get
    End Property

    Public Overrides ReadOnly Property Version As String
        Get
            Return "0.4"
        End Get
    End Property

    Public Overrides ReadOnly Property AuthorName As String
        Get
            Return "Sam Example"
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            ' The icon is taken from the project's embedded resources.
            Return My.Resources.iko27
        End Get
    End Property

    Public Overrides ReadOnly Property AuthorContact As String
        Get
            Return "sam.example@mail.example"
        End Get
    End Property

    ''' <summary>
    ''' This value identifies the assembly to Grasshopper, so changing it makes the assembly appear
    ''' to be a different one.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("4442bb24-c702-460c-a1e4-fcdd321eb886")
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Loops made easy."
        End Get
    End Property
End Class
