''' <summary>
''' Decodes an 8-byte button record: the door number from byte 0, the time from six bytes at offset
''' 1, and byte 7 translated through a table built on first use. In that table only codes 1, 3 and 4
''' map to button events.
''' </summary>
Public Class BluetoothReader_ButtonRecord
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
			' Every code not assigned below, for example 2, decodes as &HFF.
			mCodeList(i) = CType(&HFF, eRecordEvent)
		Next

		mCodeList(&H1) = eRecordEvent.eButton
		mCodeList(&H3) = eRecordEvent.eButtonLocked
		mCodeList(&H4) = eRecordEvent.eButtonControlExpire
	End Sub

	Public Overrides Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
		mRecordData = CType(bData.Clone, Byte())
		RecordType = iType
		CheckNull(bData)
		If IsNULL() Then
			Return
		End If

		'门号
		DoorNum = bData(0)
		'时间
		EventDate = ByteToDateTime(copyOfRange(bData, 1, 6))
		'事件代码
		EventCode = GetCode(bData(7))
	End Sub

	Public Overrides ReadOnly Property DataLen() As Integer
		Get
			Return 8
		End Get
	End Property
End Class
