''' <summary>
''' The reader and card codes the readers (IMReaderRW) and FrmEdit share.
''' </summary>
Public Module ModCardEnum

    ''' <summary>Reader models; FrmEdit's mReaderTypeCode shows them by this value.</summary>
    Public Enum e_ReaderType
        eReaderFC502M = 0
        eReaderFC502MS = 1
    End Enum

    ''' <summary>Why a reader command failed; FrmEdit's mErrCodeType holds the text of each value. -1 is success.</summary>
    Public Enum e_ReaderErrCode
        eReaderErrCode_NotReader = 0
        eReaderErrCode_ParReader = 1
        eReaderErrCode_Password = 2
        eReaderErrCode_NotCard = 3
        eReaderErrCode_DataErr = 4
    End Enum

    ''' <summary>Card chip type; the FC502M reports 1 to 9, anything else is 0.</summary>
    Public Enum eCardChipType
        eUnknow = 0
        eMFCard_S50 = 1
    End Enum

    ''' <summary>Buzzer patterns, sent to the reader as the beep count.</summary>
    Public Enum BuzType
        BuzError = 3
    End Enum

    ''' <summary>Whether the chip is a sector (IC) card the key table applies to.</summary>
    Public Function CardChipTypeIsIC(iType As eCardChipType) As Boolean
        Return iType = eCardChipType.eMFCard_S50
    End Function

    Public Function CardChipName(iType As eCardChipType) As String
        If iType = eCardChipType.eMFCard_S50 Then Return "IC卡(S50)"
        Return "未知卡类型" & CInt(iType)
    End Function

End Module
