' Writes the batch's export: every row and column of the table that [dbo].[UspGetNLSData]
' returned, as an XML file. A failure throws to ExportNLSData, whose Catch makes it the batch's error.
Imports System.Data

Public Class Export

    Public Shared Sub XmlExport(ByVal strLogFileName As String, ByVal dt As DataTable, ByVal strXmlFilePathName As String)
        ' WriteXml needs a table name.
        If dt.TableName = "" Then
            dt.TableName = "NLSData"
        End If
        dt.WriteXml(strXmlFilePathName)
        Logger.WriteLog(strLogFileName, "XmlExport::RowCount-" & dt.Rows.Count & " Written To " & strXmlFilePathName)
    End Sub

End Class
