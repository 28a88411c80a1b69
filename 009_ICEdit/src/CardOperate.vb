''' <summary>
''' The reader type found last (each reader sets it when a search finds it).
''' </summary>
Module USBRW

    Public ReaderType As e_ReaderType

    Public Sub SetReaderType(iType As e_ReaderType)
        ReaderType = iType
    End Sub

End Module

''' <summary>
''' Card work of FrmEdit on whichever reader is found (FC502M first, then FC502MS). Encrypting gives every sector in use
''' of a blank card (keys FrmEdit.NULLCardPassword) its key from the key table; decrypting opens each such sector with
''' the table key (or, failing that, with UserDefinePassword, the secondary password) and makes it blank again. Each
''' sector rewrites its trailer (block 3: key A, access bits, key B) and is one ProcessStep.
''' </summary>
Public Class CardOperate
    Implements IMReaderRW_Callback

    ''' <summary>Bytes of the card number the readers report.</summary>
    Public Shared CardByteLen As Integer = 4

    Public SectionList As List(Of SectionDetial)
    Public UserDefinePassword As String

    Public Event SearchReaderResult(bIsSearch As Boolean, iType As e_ReaderType)
    Public Event SearchCardResult(bIsSearch As Boolean, dCard As UInteger, iType As eCardChipType)
    Public Event ProcessStep(iStep As Integer)
    Public Event ProcessMax(iMax As Integer)
    Public Event EncodeCardResult(bResult As Boolean)
    Public Event DecodeCardResult(bResult As Boolean)

    ''' <summary>Access bits of a trailer whose key A reads and writes the whole sector.</summary>
    Private Shared ReadOnly AccessBits() As Byte = {&HFF, &H7, &H80, &H69}

    Private mReader As IMReaderRW
    Private mReaderFound As Boolean
    Private mSearchType As e_ReaderType
    Private mIsEncode As Boolean
    Private mSection As Integer
    Private mUseSecondPassword As Boolean

    ''' <summary>Each request answers through its event, from a task of its own.</summary>
    Public Sub AutoSearchReader()
        ModMain.NewTask(Sub()
                            If mReaderFound Then
                                RaiseEvent SearchReaderResult(True, USBRW.ReaderType)
                            Else
                                SearchReader(e_ReaderType.eReaderFC502M)
                            End If
                        End Sub)
    End Sub

    Private Sub SearchReader(iType As e_ReaderType)
        CloseReader()
        mSearchType = iType
        If iType = e_ReaderType.eReaderFC502M Then mReader = New USBRWFC502M Else mReader = New USBRWFC502MS
        mReader.SearchReader(Me)
    End Sub

    Public Sub SearchCard()
        ModMain.NewTask(Sub()
                            If mReader Is Nothing Then
                                RaiseEvent SearchCardResult(False, 0, eCardChipType.eUnknow)
                            Else
                                mReader.SearchCard(Me)
                            End If
                        End Sub)
    End Sub

    Public Sub EncodeCard()
        ModMain.NewTask(Sub() StartCard(True))
    End Sub

    Public Sub DecodeCard()
        ModMain.NewTask(Sub() StartCard(False))
    End Sub

    Public Sub CloseReader()
        If mReader IsNot Nothing Then mReader.CloseCOM()
        mReader = Nothing
        mReaderFound = False
    End Sub

    Public Sub ActiveBuz(iType As BuzType)
        If mReader IsNot Nothing Then mReader.ActiveBuz(CByte(iType))
    End Sub

    Private Sub StartCard(bEncode As Boolean)
        mIsEncode = bEncode
        mSection = -1
        RaiseEvent ProcessMax(SectionList.Count)
        NextSection()
    End Sub

    ''' <summary>Steps to the next sector in use and rewrites its trailer; the result comes to WriteSectionCallback.</summary>
    Private Sub NextSection()
        mUseSecondPassword = False
        Do
            mSection += 1
            If mSection >= SectionList.Count Then
                CardOver(True)
                Return
            End If
            If SectionList(mSection).Use Then Exit Do
            RaiseEvent ProcessStep(mSection + 1)
        Loop
        WriteTrailer()
    End Sub

    Private Sub WriteTrailer()
        Dim oSection As SectionDetial = SectionList(mSection)
        Dim sOpen As String = oSection.SectionPassword, sNew As String = FrmEdit.NULLCardPassword
        If mIsEncode Then
            sOpen = FrmEdit.NULLCardPassword
            sNew = oSection.SectionPassword
        ElseIf mUseSecondPassword Then
            sOpen = UserDefinePassword
        End If
        Dim bKey() As Byte = DataTool.StringExtensions.HexToByte(sNew)
        Dim bTrailer As New List(Of Byte)(16)
        bTrailer.AddRange(bKey)
        bTrailer.AddRange(AccessBits)
        bTrailer.AddRange(bKey)
        mReader.WriteSection(CByte(oSection.SectionNum), 3, 1, 1, sOpen, bTrailer.ToArray(), Me)
    End Sub

    Private Sub CardOver(bResult As Boolean)
        If mIsEncode Then
            RaiseEvent EncodeCardResult(bResult)
        Else
            RaiseEvent DecodeCardResult(bResult)
        End If
    End Sub

#Region "IMReaderRW_Callback"

    Public Sub SearchReaderCallback(bIsSearch As Boolean, sSN As String, iType As e_ReaderType, iCOM As Integer) Implements IMReaderRW_Callback.SearchReaderCallback
        If bIsSearch Then
            mReaderFound = True
            RaiseEvent SearchReaderResult(True, iType)
        ElseIf mSearchType = e_ReaderType.eReaderFC502M Then
            ModMain.NewTask(Sub() SearchReader(e_ReaderType.eReaderFC502MS))
        Else
            CloseReader()
            RaiseEvent SearchReaderResult(False, iType)
        End If
    End Sub

    Public Sub SearchCardCallback(bIsSearch As Boolean, dCard As UInteger, iCardType As eCardChipType) Implements IMReaderRW_Callback.SearchCardCallback
        RaiseEvent SearchCardResult(bIsSearch, dCard, iCardType)
    End Sub

    Public Sub ReadSectionCallback(bIsRead As Boolean, iErrCode As e_ReaderErrCode, ByRef bData() As Byte) Implements IMReaderRW_Callback.ReadSectionCallback
    End Sub

    ''' <summary>A sector done goes on to the next; a decrypt the table key can't open tries the secondary password once.</summary>
    Public Sub WriteSectionCallback(bIsWrite As Boolean, iErrCode As e_ReaderErrCode) Implements IMReaderRW_Callback.WriteSectionCallback
        If bIsWrite Then
            RaiseEvent ProcessStep(mSection + 1)
            ModMain.NewTask(Sub() NextSection())
        ElseIf iErrCode = e_ReaderErrCode.eReaderErrCode_Password AndAlso Not mIsEncode AndAlso Not mUseSecondPassword AndAlso Not String.IsNullOrEmpty(UserDefinePassword) Then
            mUseSecondPassword = True
            ModMain.NewTask(Sub() WriteTrailer())
        Else
            CardOver(False)
        End If
    End Sub

    Public Sub ReadCardCallback(dCard As UInteger, iCardType As eCardChipType) Implements IMReaderRW_Callback.ReadCardCallback
    End Sub

#End Region

End Class
