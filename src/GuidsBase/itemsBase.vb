' Holds fixed identifiers, grouped into modules, for loop start, loop end and related components.
' The first three modules keep their values in private fields and expose them through Friend
' properties, so they are visible only inside this assembly. The last module builds each Guid from
' a literal on every read and exposes it publicly. Because several modules declare properties with
' the same names, code elsewhere must qualify them by module name, as the registration code does
' with Anemone04.
Namespace GuidsBase
Module Anemone01
    ''' <summary>
    ''' The field is set once, when the module is first used. Editing the string in any way yields a
    ''' different identifier, so nothing that compares against the old value will match it any more.
    ''' </summary>
    Private ls01 As Guid = New Guid("d97c942b-9aca-4c42-9ddb-cebef52c0c5e")
    Private le01 As Guid = New Guid("a13a275c-4ff5-4e05-b029-4be55652f314")

    Friend ReadOnly Property loopStart As Guid
        Get
            Return ls01
        End Get
    End Property

    Friend ReadOnly Property loopEnd As Guid
        Get
            Return le01
        End Get
    End Property
End Module

''' <summary>
''' Same layout as the module above, but with its own pair of values. Its property names clash with
''' those of the other modules, so callers must name the module.
''' </summary>
Module Anemone02
    Private ls02 As Guid = New Guid("b534083b-e2eb-4a5e-bf1c-230c5d983cbf")
    Private le02 As Guid = New Guid("d041be93-f444-4ed8-8d06-b8a00763aa29")

    Friend ReadOnly Property loopStart As Guid
        Get
            Return ls02
        End Get
    End Property

    Friend ReadOnly Property loopEnd As Guid
        Get
            Return le02
        End Get
    End Property
End Module

''' <summary>
''' Adds a third identifier, read through loopGen, alongside the usual start and end pair.
''' </summary>
Module Anemone026
    Private ls026 As Guid = New Guid("637eeb8f-14d6-487a-8563-8c0e3b7163c7")
    Private le026 As Guid = New Guid("fef3fe77-8221-4884-8fd3-0e15cd47a219")
    Private lg026 As Guid = New Guid("8b20e746-0b1e-47e9-8fbf-554e8ba85c80")

    Friend ReadOnly Property loopStart As Guid
        Get
            Return ls026
        End Get
    End Property

    Friend ReadOnly Property loopEnd As Guid
        Get
            Return le026
        End Get
    End Property

    Friend ReadOnly Property loopGen As Guid
        Get
            Return lg026
        End Get
    End Property
End Module

Module Anemone04
    ''' <summary>
    ''' Unlike the modules above, each property here parses a new Guid from its literal on every
    ''' read and keeps no field. Equal text always gives equal values, so comparisons between reads
    ''' still match.
    ''' </summary>
    Public ReadOnly Property ClassicLoopStart As Guid
        Get
            Return New Guid("2576f657-2f0d-4e3e-9dfb-c79eb4cd13d7")
        End Get
    End Property

    Public ReadOnly Property ClassicLoopEnd As Guid
        Get
            Return New Guid("15483310-2ce2-48c6-b803-9dee8cb7cc9b")
        End Get
    End Property

    Public ReadOnly Property SpeedyLoopStart As Guid
        Get
            Return New Guid("7cd2f235-466e-4d30-bd3c-3b9573ac7dda")
        End Get
    End Property

    Public ReadOnly Property SpeedyLoopEnd As Guid
        Get
            Return New Guid("4e5b891f-3e8d-4b3d-b677-996c63b3ac70")
        End Get
    End Property

    Public ReadOnly Property OutOfCoreLoop As Guid
        Get
            Return New Guid("702f9bbb-eff2-4e01-ba87-73ba87b26dc3")
        End Get
    End Property

    Public ReadOnly Property OutOfCoreInput As Guid
        Get
            Return New Guid("35b0046f-7286-4163-b202-9be282c605ea")
        End Get
    End Property

    Public ReadOnly Property OutOfCoreOutput As Guid
        Get
            Return New Guid("211a35b9-f4fd-4cdb-b56d-ebad2f7bc496")
        End Get
    End Property

    ''' <summary>
    ''' OutOfCorePassword, TimeBuffer and LinkParameter are not given an alias in the registration
    ''' code, unlike the other seven identifiers here.
    ''' </summary>
    Public ReadOnly Property OutOfCorePassword As Guid
        Get
            Return New Guid("cc25ab20-da34-4ef2-9ad0-2d1f05326737")
        End Get
    End Property

    Public ReadOnly Property TimeBuffer As Guid
        Get
            Return New Guid("56d2f440-c35b-4a4d-823d-555df682b6ab")
        End Get
    End Property

    Public ReadOnly Property LinkParameter As Guid
        Get
            Return New Guid("6cc73910-22ac-4eb4-882b-eb9d63b8f3c2")
        End Get
    End Property
End Module
End Namespace
