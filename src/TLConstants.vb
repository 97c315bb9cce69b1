''' <summary>
''' The program's shared enumerations. It is a Module, so its members can be named bare.
''' </summary>
Public Module TLConstants

    Public Enum Units
        Lbs = 0
        Kg = 1
    End Enum

    Public Enum Gender
        Female = 0
        Male = 1
    End Enum

    ''' <summary>
    ''' Where a measurement came from; All (-1) means no filter on Source.
    ''' </summary>
    Public Enum MeasurementSource
        All = -1
        Manual = 0
        ANTScale = 1
        FITWatch = 2
        Import = 3
    End Enum

    Public Enum HealthVaultResult
        NoError
        NotProvisioned
        UnknownError
        NoInternet
        Canceled
    End Enum

    Public Enum CollectorMeasurementFormats
        MicroDisplay
        MCDII
        BraraviaKey
        BraraviaKey2
        HeightRod
    End Enum

    <Flags()> Public Enum ProgramIdentityFlags
        None = 0
        TCEScheme = 1
        IronKids = 2
    End Enum

    <Flags()> Public Enum AnalysisInfoFlags
        None = 0
        ShowValueUnits = 1
        BlackAndWhite = 2
        HideTitle = 4
        SimpleGoal = 8
    End Enum

    ''' <summary>
    ''' The record code at the start of each line that FitDLL writes; 2 is the user profile line.
    ''' </summary>
    Public Enum FitRecordTypes
        Scale = 1
        Profile = 2
    End Enum

    Public Enum TLUserStatus
        Active = 1
        Inactive = 2
    End Enum

    Public Enum SpecialClassID
        MinValid = 10
    End Enum

End Module
