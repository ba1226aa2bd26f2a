Imports System.Text
Imports System.Xml

''' <summary>
''' Session sequence reset, filed under MessageCategory.Misc, while the security messages use Depth.
''' TMXVAN, BAX, CME_GBOX, BSE, HKEX, CME_European and TT all send NewSeqNo then GapFillFlag.
''' </summary>
Public Class MsgFIXSequenceReset
  Inherits MsgFIXBase

  ''' <summary>
  ''' Both values are kept as the strings received. Nothing here checks that NewSeqNo is numeric or
  ''' that GapFillFlag is Y or N.
  ''' </summary>
  Public NewSeqNo As String
  Public GapFillFlag As String

  Public Sub New()
    MyBase.New(MessageType.FIXSequenceReset, MessageCategory.Misc)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, _
                 ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXSequenceReset, MessageCategory.Misc, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    NewSeqNo = ""
    GapFillFlag = ""
  End Sub

  ' Note: The FixMsg and all fields START WITH The 1st body field.  It does NOT include the message header! (which is seq no, sender, target)
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsbFixMsg As New StringBuilder
    lsbFixMsg.Append(BaseBuildMessage)  ' Inherited method to add common message header

    Select Case MessageVersion
      Case FixMessageVersion.TMXVAN
        ' All seven cases are identical. A version without a case here sends the header only, with
        ' neither NewSeqNo nor GapFillFlag.
        AddTag(lsbFixMsg, Tags.NewSeqNo, NewSeqNo, False)        'Position 4 - Required
        AddTag(lsbFixMsg, Tags.GapFillFlag, GapFillFlag, True) 'Position 5 - Optional  : Y/N
      Case FixMessageVersion.BAX
        AddTag(lsbFixMsg, Tags.NewSeqNo, NewSeqNo, False)        'Position 4 - Required
        AddTag(lsbFixMsg, Tags.GapFillFlag, GapFillFlag, True) 'Position 5 - Optional  : Y/N         
      Case FixMessageVersion.CME_GBOX
        AddTag(lsbFixMsg, Tags.NewSeqNo, NewSeqNo, False)        'Position 4 - Required
        AddTag(lsbFixMsg, Tags.GapFillFlag, GapFillFlag, True) 'Position 5 - Optional  : Y/N    
      Case FixMessageVersion.BSE
        AddTag(lsbFixMsg, Tags.NewSeqNo, NewSeqNo, False)        'Position 4 - Required
        AddTag(lsbFixMsg, Tags.GapFillFlag, GapFillFlag, True) 'Position 5 - Optional  : Y/N   
      Case FixMessageVersion.HKEX
        AddTag(lsbFixMsg, Tags.NewSeqNo, NewSeqNo, False)        'Position 4 - Required
        AddTag(lsbFixMsg, Tags.GapFillFlag, GapFillFlag, True) 'Position 5 - Optional  : Y/N     
      Case FixMessageVersion.CME_European
        AddTag(lsbFixMsg, Tags.NewSeqNo, NewSeqNo, False)        'Position 4 - Required
        AddTag(lsbFixMsg, Tags.GapFillFlag, GapFillFlag, True) 'Position 5 - Optional  : Y/N      
      Case FixMessageVersion.TT
        AddTag(lsbFixMsg, Tags.NewSeqNo, NewSeqNo, False)        'Position 4 - Required
        AddTag(lsbFixMsg, Tags.GapFillFlag, GapFillFlag, True) 'Position 5 - Optional  : Y/N
    End Select

    Return Encoding.ASCII.GetBytes(lsbFixMsg.ToString)
  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    ' Returns True only for NewSeqNo and GapFillFlag; any other tag gives False.
    Select Case piTag
      Case Tags.NewSeqNo
        NewSeqNo = psValue
      Case Tags.GapFillFlag
        GapFillFlag = psValue
      Case Else
        Return False
    End Select
    Return True
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim lxmlDoc As New XmlDocument
    Dim lxmlElem As XmlNode = lxmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    lxmlDoc.AppendChild(lxmlElem)

    ' Save Header info
    SaveBaseAttributes(lxmlElem)

    ' Save Attributes for this message
    ' Save Message specific info
    XMLUtil.SaveAttribute(lxmlElem, "NewSeqNo", NewSeqNo, False)
    XMLUtil.SaveAttribute(lxmlElem, "GapFillFlag", GapFillFlag, False)
    Return lxmlElem.OuterXml
  End Function
End Class
