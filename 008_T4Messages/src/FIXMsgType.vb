' Describes a referenced message type and its direction, and writes them, along with four related
' version fields, as a MsgType element under a parent node.
Option Strict Off

Public Class FIXMsgType
    Public RefMsgType As String = ""
    Public MsgDirection As String = ""
    Public RefApplVerID As String = ""
    Public RefApplExtID As String = ""
    Public RefCstmApplVerID As String = ""
    Public DefaultVerIndicator As String = ""

    ''' <summary>
    ''' Resets every field to an empty string, the same value the field initializers already give,
    ''' so both constructors start from a blank state.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.RefMsgType = ""
        Me.MsgDirection = ""
        Me.RefApplVerID = ""
        Me.RefApplExtID = ""
        Me.RefCstmApplVerID = ""
        Me.DefaultVerIndicator = ""
    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor first, then sets only the type and direction. The
    ''' three version fields and DefaultVerIndicator stay empty until they are assigned.
    ''' </summary>
    Public Sub New(ByVal psRefMsgTypeID As String, ByVal psMsgDirection As String)

        Me.New()

        Me.RefMsgType = psRefMsgTypeID
        Me.MsgDirection = psMsgDirection
    End Sub

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "MsgType", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "RefMsgType", Me.RefMsgType)
        XMLUtil.SaveAttribute(oNode, "MsgDirection", Me.MsgDirection)
        XMLUtil.SaveAttribute(oNode, "RefApplVerID", Me.RefApplVerID)
        XMLUtil.SaveAttribute(oNode, "RefApplExtID", Me.RefApplExtID)
        XMLUtil.SaveAttribute(oNode, "RefCstmApplVerID", Me.RefCstmApplVerID)
        XMLUtil.SaveAttribute(oNode, "DefaultVerIndicator", Me.DefaultVerIndicator)


    End Sub

End Class
