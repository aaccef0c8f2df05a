' Stand-in for the common library: the program's settings and grid data, through the UIProxy stand-in.
Imports System.Configuration
Imports TMS.GUI.LogixConnector

Namespace CTMS.Common
    Public Enum GmConfig
        POL_API_KEY
        POL_API_URL
    End Enum

    Public Class CommonHelper
        Public Shared Function GetGmConfig(ByVal key As GmConfig) As String
            Return ConfigurationManager.AppSettings(key.ToString())
        End Function

        Public Shared Function getGridData(ByVal sql As String, ByVal where As String, ByVal tableName As String) As DataSet
            Dim ds = UIProxy.ExecuteQuery("CommonBiz", "GetDataBySql", New Object() {sql & where})
            ds.Tables(0).TableName = tableName
            Return ds
        End Function
    End Class
End Namespace
