' Defines the batches of local rows and the XML message shapes built from them. UploadDetial
' gathers door, employee, deleted-employee and card-record lists from the Model namespace, each
' with its own count field; nothing here ties a count to its list's length. The other classes sit
' outside the Model namespace and are shaped for XmlSerializer. Each message serializes with a
' root element named xml, and each field maps to the short name fixed by its XmlElement attribute,
' so renaming a field keeps the XML unchanged but editing an ElementName does not.
Option Strict On
Option Explicit On


Imports System.Xml.Serialization

Namespace Model
Public Class UploadDetial
    Public DoorCount As Integer
    Public EmplCount As Integer
    Public EmplDelCount As Integer
    Public RecordCount As Integer

    Public DoorList As List(Of CARD_Door)
    Public EmplList As List(Of Card_Empl)
    Public EmplDeleteList As List(Of Card_DeleteEmpl)
    Public RecordList As List(Of Card_Record)
End Class
End Namespace

''' <summary>
''' XmlElement on a List writes each AddrItem as its own item element directly under the root, with
''' no wrapping element.
''' </summary>
<XmlRoot(ElementName:="xml")>
Public Class AddrDetial
    <XmlElement(ElementName:="mjxtsqm")> _
    Public AccessCode As String
    <XmlElement(ElementName:="item")> _
    Public AddrList As List(Of AddrItem)
End Class
Public Class AddrItem
    <XmlElement(ElementName:="dzbmsqm")> _
    Public AddrCode As String

    <XmlElement(ElementName:="xxdz")> _
    Public Path As String

    <XmlElement(ElementName:="lb")> _
    Public AddrType As Integer
End Class

'添加员工
<XmlRoot(ElementName:="xml")>
Public Class EmplRegister
    <XmlElement(ElementName:="dzbmsqm")> _
    Public AddrCode As String
    <XmlElement(ElementName:="mjxtsqm")> _
    Public AccessCode As String
    <XmlElement(ElementName:="djsj")> _
    Public RegisterDate As String
    <XmlElement(ElementName:="zjhm")> _
    Public IDCard As String
    <XmlElement(ElementName:="zjzl")> _
    Public IDCardType As Integer = 10   '证件种类
    <XmlElement(ElementName:="xm")> _
    Public Name As String

    <XmlElement(ElementName:="lxdh")> _
    Public Phone As String = "不祥"
    <XmlElement(ElementName:="fwcs")> _
    Public WorkAddr As String = "不祥"
    <XmlElement(ElementName:="ejfh")> _
    Public Desc As String = String.Empty

End Class

'删除员工
<XmlRoot(ElementName:="xml")>
Public Class EmplDelete
    <XmlElement(ElementName:="dzbmsqm")> _
    Public AddrCode As String
    <XmlElement(ElementName:="mjxtsqm")> _
    Public AccessCode As String
    <XmlElement(ElementName:="zxsj")> _
    Public DeleteDate As String
    <XmlElement(ElementName:="zjhm")> _
    Public IDCard As String
    <XmlElement(ElementName:="zjzl")> _
    Public IDCardType As Integer = 10   '证件种类
End Class

'上传刷卡信息
<XmlRoot(ElementName:="xml")>
Public Class UploadCardRecord
    <XmlElement(ElementName:="mjsbbh")> _
    Public DoorSN As String
    <XmlElement(ElementName:="mjxtsqm")> _
    Public AccessCode As String
    <XmlElement(ElementName:="zjhm")> _
    Public IDCard As String
    <XmlElement(ElementName:="zjzl")> _
    Public IDCardType As Integer = 10   '证件种类
    <XmlElement(ElementName:="xm")> _
    Public Name As String

    '出入类型(0-入 1-出)
    <XmlElement(ElementName:="crlx")> _
    Public In_Out_Type As Integer
    <XmlElement(ElementName:="crsj")> _
    Public EventDate As String
End Class

'门禁注册
<XmlRoot(ElementName:="xml")>
Public Class DoorRegister
    <XmlElement(ElementName:="mjsbbh")> _
    Public DoorSN As String
    <XmlElement(ElementName:="mjwzmc")> _
    Public DoorLctn As String
    <XmlElement(ElementName:="dzbmsqm")> _
    Public AddrCode As String
    <XmlElement(ElementName:="mjxtsqm")> _
    Public AccessCode As String
    <XmlElement(ElementName:="djsj")> _
    Public RegisterDate As String
End Class

'服务器返回
<XmlRoot(ElementName:="xml")>
Public Class ServerReturn
    ''' <summary>
    ''' Without XmlElement attributes the element names are the field names themselves, matched
    ''' case-sensitively on deserialization.
    ''' </summary>
    Public state As String
    Public returnmsg As String
End Class
