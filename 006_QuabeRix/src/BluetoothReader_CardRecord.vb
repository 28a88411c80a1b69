' Decodes a 12-byte card record. The card number comes from bytes 0–3, the time from six bytes at
' offset 4, the open type from byte 10 (stored as ReaderType), and the event code from byte 11.
' The code is translated through a shared table built on first lookup, where unmapped codes give
' &HFF.
Option Strict On

Public Class BluetoothReader_CardRecord
	Inherits Record

	Private Shared mCodeList(255) As eRecordEvent

	Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
		' Index 0 is never assigned a mapping, so once IniCode has filled it with &HFF this test
		' fails and the table is not rebuilt.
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

		mCodeList(&H1) = eRecordEvent.eCardOpen
		mCodeList(&H8) = eRecordEvent.eCardRepeat
		mCodeList(&H9) = eRecordEvent.eCardExpire
		mCodeList(&HA) = eRecordEvent.eCardTimeGroupExpire
		mCodeList(&HC) = eRecordEvent.eCardInvalid
		mCodeList(&HF) = eRecordEvent.eCardOpenCountInvalid
		mCodeList(&H13) = eRecordEvent.eCardLocked
		mCodeList(&H16) = eRecordEvent.eCardLose
		mCodeList(&H17) = eRecordEvent.eCardBlacklist
		mCodeList(&H1F) = eRecordEvent.eCardRegFree
		mCodeList(&H2B) = eRecordEvent.eControlInvalid_Card
		mCodeList(&H2D) = eRecordEvent.eCardImminentInvalid
		mCodeList(&H50) = eRecordEvent.eCardOpenIn
		mCodeList(&H51) = eRecordEvent.eCardOpenOut
	End Sub

	Public Overrides Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
		mRecordData = CType(bData.Clone, Byte())
		RecordType = iType
		CheckNull(bData)
		If IsNULL() Then
			Return
		End If

		'卡号
		Card = ByteToInt32(bData, 0, 4)
		'时间
		EventDate = ByteToDateTime(copyOfRange(bData, 4, 6))
		'开门类型
		ReaderType = bData(10)
		'事件代码
		EventCode = GetCode(bData(11))
	End Sub

	Public Overrides ReadOnly Property DataLen() As Integer
		Get
			Return 12
		End Get
	End Property

End Class
