Namespace SolreRio.IOManagement
    ''' <summary>
    ''' Protocol constants of the UDP board: message tags, delimiters and limits.
    ''' </summary>
    Public Module IOConstants
        ' First digital output slot sent in the output message
        Public Const StartDATA As Integer = 0
        ' Closes a tag such as "DIN<...>"
        Public Const EndOfSpell As String = ">"
        Public Const SpellDelimiterChar As Char = ","c
        Public Const SpellDelimiter As String = ","
        Public Const EndOfMessageChar As Char = ChrW(13)
        ' Middle slot of the three-equal-sizes check, which reads slots 0 to 2
        Public Const BasicPeakOrd As Integer = 1
        Public Const ADCgetDataConst As String = "ADC<"
        Public Const ADCsetModConst As String = "MOD<"
        Public Const ADCsetSPFConst As String = "SPF<"
        ' Largest filter depth that SetFilterDepth sends
        Public Const NumberOfDataBytes As Integer = 32
    End Module
End Namespace
