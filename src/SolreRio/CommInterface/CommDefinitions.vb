' Groups the enumerations and one constant message for data direction, reader return codes,
' register kinds, command codes and languages; none of it holds logic or state.
Namespace SolreRio.CommInterface
    Public Enum __DATADIR
        NONE
        INPUT
        OUTPUT
        BIDIR
    End Enum

    ''' <summary>
    ''' Return codes of AsciiFrameReader.
    ''' </summary>
    Public Enum __ErrorCodes
        ''' <summary>
        ''' NoError is pinned to 0, and the codes after it count upward implicitly, so ErrorLicense
        ''' is 1 and ErrorOpenPort is 5.
        ''' </summary>
        NoError = 0
        ErrorLicense
        ErrorBadArgument
        ErrorFrameParsing
        ErrorPortAlreadyOpen
        ErrorOpenPort
    End Enum

    Friend Class ErrorMessages
        Friend Const LicenseError As String = "Missing License File!"
    End Class

    Public Enum __REGTYPE
        ''' <summary>
        ''' COILS starts at 1, so REGISTERS is 2 and a zero value matches no member.
        ''' </summary>
        COILS = 1
        REGISTERS
    End Enum

    Public Enum __CMDCODE
        ''' <summary>
        ''' INVALID takes 0, so an unset value reads as INVALID, and LAST ends the list at 27.
        ''' </summary>
        INVALID
        TITLE
        CFG
        BAUD
        LOADDEFAULTS
        START
        ''' <summary>
        ''' Brackets are needed because Stop is a Visual Basic keyword.
        ''' </summary>
        [STOP]
        SAMPLING_TIME
        TXINTERVAL
        READINPUTS
        OPERATEOUTPUT
        SETTENCODER
        SEARCHINDEX
        MULFACTOR
        DATAREQ
        HOMING
        ABORT
        DATAMODE
        SINGLEOUTPUT
        MASTER1
        MASTER2
        SLOPE
        OFFSET
        FILTERDEPTH
        DISPLAY
        RTC
        IOTSETTING
        LAST
    End Enum

    Public Enum IBRLanguage
        ''' <summary>
        ''' Values run explicitly from 1 to 13, so 0 matches no language.
        ''' </summary>
        English = 1
        German = 2
        Italian = 3
        French = 4
        Spanish = 5
        Finnish = 6
        Norwegian = 7
        Danish = 8
        Dutch = 9
        Portuguese = 10
        Japanese = 11
        Swedish = 12
        Chinese = 13
    End Enum
End Namespace
