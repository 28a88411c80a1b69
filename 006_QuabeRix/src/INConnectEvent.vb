Option Explicit On


Imports QuabeRix.Connect
Imports QuabeRix.Command

''' <summary>
''' Host callback sink; ConnectInfo identifies which connection each report comes from.
''' </summary>
Public Interface INConnectEvent
    Sub RaiseDataArrivalEvent(oInfo As ConnectInfo, bData As Byte())
    Sub RaiseSendEvent(oInfo As ConnectInfo, bData As Byte())
    Sub RaiseCommandTimeout(oInfo As ConnectInfo, iCommandCode As Integer, iStep As Integer, oValue As Object)
    Sub RaiseCommandAchieve(oInfo As ConnectInfo, iCommandCode As Integer, oValue As Object)
    ''' <summary>
    ''' Progress comes as a value and a maximum, both Long, not as a percentage.
    ''' </summary>
    Sub RaiseSendProcess(oInfo As ConnectInfo, iCommandCode As Integer, iProcessValue As Long, iProcessMax As Long)
    Sub RaiseConnectError(oInfo As ConnectInfo, iCommandCode As Integer, oValue As Object)
    Sub RaiseWatchEvent(oInfo As ConnectInfo, iRecordCode As Integer, bData As Byte())
    Sub RaisePasswordError(oInfo As ConnectInfo, iCommandCode As Integer, oValue As Object)
    Sub RaiseDecompileText(sTxt As String)
    ''' <summary>
    ''' Lets the host supply a password per SN on demand.
    ''' </summary>
    Function SearchEncryptionPasswrod(SN As String) As String
End Interface
