Imports System.xml

#Region "Template Modifications"

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#End Region

'********************************************************************
'*** user-customizable message extensions and change-control area ***
'********************************************************************

#Region "Message Definitions"

#End Region
