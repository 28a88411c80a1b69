''' <summary>
''' Describes a card reader that reports its results through callbacks rather than return values:
''' searching for a reader or a card and reading or writing sector blocks each hand their outcome to
''' the IMReaderRW_Callback object passed in. The card number, raw bytes and chip type are then read
''' back through the query functions. Sector access takes a sector, a start block, a block count, a
''' password type and a password string.
''' </summary>
Public Interface IMReaderRW

    Sub SearchReader(oCallback As IMReaderRW_Callback)
    Sub SearchCard(oCallback As IMReaderRW_Callback)

    Sub ReadSection(iSection As Byte, iBlock As Byte, iReadCount As Byte, iPasswordType As Byte, sPassword As String, oCallback As IMReaderRW_Callback)
    Sub WriteSection(iSection As Byte, iBlock As Byte, iWriteBlock As Byte, iPasswordType As Byte, sPassword As String, bWriteData() As Byte, oCallback As IMReaderRW_Callback)


    Function IsSelectCard() As Boolean
    Function GetCardNum() As UInteger
    Function GetCardByteData() As Byte()
    Function GetCardChipType() As eCardChipType

    Sub CloseCOM()

    Sub ActiveBuz(iCount As Byte)


End Interface

''' <summary>
''' Each callback carries a success flag first. The read and write callbacks also carry a reader
''' error code, and the read callback takes the data buffer ByRef.
''' </summary>
Public Interface IMReaderRW_Callback

    Sub SearchReaderCallback(bIsSearch As Boolean, sSN As String, iType As e_ReaderType, iCOM As Integer)
    Sub SearchCardCallback(bIsSearch As Boolean, dCard As UInteger, iCardType As eCardChipType)

    Sub ReadSectionCallback(bIsRead As Boolean, iErrCode As e_ReaderErrCode, ByRef bData() As Byte)
    Sub WriteSectionCallback(bIsWrite As Boolean, iErrCode As e_ReaderErrCode)

    Sub ReadCardCallback(dCard As UInteger, iCardType As eCardChipType)
End Interface
