''' <summary>
''' Decodes an 8-byte system record. Unlike the reader records, the event code comes first, at byte
''' 0, and the time follows in six bytes from offset 1; the code table covers run, restart, format,
''' temperature and voltage events.
''' </summary>
Public Class BluetoothReader_SystemRecord
	Inherits Record

	Private Shared mCodeList(255) As eRecordEvent

	Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
		If mCodeList(0) = 0 Then
			IniCode()
		End If

		Return mCodeList(iIndex)
	End Function

	Private Shared Sub IniCode()
		Dim i As Integer
		For i = 0 To mCodeList.Length - 1
			mCodeList(i) = CType(&HFF, eRecordEvent)
		Next

		mCodeList(&H1) = eRecordEvent.eSystemRun
		mCodeList(&H2) = eRecordEvent.eSystemRestart
		mCodeList(&H3) = eRecordEvent.eSystemFormat

		mCodeList(&H4) = eRecordEvent.eSystemTemperatureHigh
		mCodeList(&H6) = eRecordEvent.eSystemTemperatureFault

		mCodeList(&H7) = eRecordEvent.eSystemVoltageLow

		mCodeList(&H8) = eRecordEvent.eSystemVHigh
		mCodeList(&HC) = eRecordEvent.eSystemVRecover

	End Sub

	''' <summary>
	''' No door number or reader type is set; only the event code and time are taken from the data.
	''' </summary>
	Public Overrides Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
		mRecordData = CType(bData.Clone, Byte())
		RecordType = iType
		CheckNull(bData)
		If IsNULL() Then
			Return
		End If

		'事件代码
		EventCode = GetCode(bData(0))
		'时间
		EventDate = ByteToDateTime(copyOfRange(bData, 1, 6))
	End Sub

	Public Overrides ReadOnly Property DataLen() As Integer
		Get
			Return 8
		End Get
	End Property
End Class
