Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Detail counterpart of FillSummary: runs Query on the detail command (m_CmdFill) and fills
    ''' Table through the detail adapter (m_DAFill); ODBC through OLE DB fills from the recordset.
    ''' A web connection (QuaneVo) sends Query to the web reports service and fills Result instead.
    ''' </summary>
    Public Sub FillDetail(ByVal Table As DataTable, ByVal Query As String)
        LogNonbreakingQueryCharacters(Query, "FillDetail")
        If m_DConnection.Type = "QuaneVo" Then
            m_Result = QuaneVoTableReader.Read(WRServices.WRStandardQuery(m_DConnection, Query, client))
            Return
        End If
        m_CmdFill.CommandText = Query
        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then
            m_RecordSet = m_CmdFill.execute
            m_DAFill.Fill(Table, m_RecordSet)
        Else
            m_DAFill.Fill(Table)
        End If
    End Sub

    ''' <summary>Runs Query into this connection's own Result table.</summary>
    Public Sub FillDetail(ByVal Query As String)
        FillDetail(m_Result, Query)
    End Sub

End Class
