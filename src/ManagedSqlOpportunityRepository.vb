Imports System.Xml
Public Class ManagedSqlOpportunityRepository
    Implements IManagedOpportunityRepository

#Region "Privates"
    ''' <summary>
    ''' Runs every statement that both methods build; Create uses it twice, first for the
    ''' opportunity row and then for the log row.
    ''' </summary>
    Private _sqlRepository As IManagedSqlRepository

    Private _context As IContext
#End Region

    Public Sub New(ByRef argSqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = argSqlRepository
        _context = context
    End Sub

    ''' <summary>
    ''' Stores the whole opportunity as one XML document under an "Opportunity" root element. Status
    ''' and ExternalId always start at 0. The new identifier is written back onto the argument and
    ''' returned.
    ''' </summary>
    Public Function Create(argOpportunity As ManagedOpportunity) As Integer Implements IManagedOpportunityRepository.Create
        Dim sql As String
        Dim helper As New SqlHelper("Opportunities")
        Dim xmlDoc As New XmlDocument()
        Dim rootElement As XmlElement = xmlDoc.CreateElement("Opportunity")
        xmlDoc.AppendChild(rootElement)
        argOpportunity.StoreInXml(rootElement)

        helper.AddQuickSetData("OpportunityData", xmlDoc.OuterXml)
        helper.AddQuickSetData("OpportunityStatus", 0)
        helper.AddQuickSetData("ExternalId", 0)
        ' The identifier must be set here, before the log statement below is formatted, because
        ' that statement embeds it as Param1.
        argOpportunity.OpportunityId = _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment())

        'log opportunity creation
        sql = String.Format("INSERT IGNORE INTO PluginCalls" +
                   "(" + "`PluginType`, `ID`, `Param1`, `Param2`, `Param3`, `Param4`" + ")" +
               " VALUES (-655361, 0, {0}, 0, '', '');", argOpportunity.OpportunityId)
        ' With INSERT IGNORE, the database can skip this log row instead of failing if it
        ' conflicts with an existing key. The opportunity row above is already stored either way,
        ' and the identifier this call returns is discarded.
        _sqlRepository.ExecuteInsertGetIdentifier(sql)

        Return argOpportunity.OpportunityId
    End Function

    Public Function GetByOpportunityId(ID As Integer) As ManagedOpportunity Implements IManagedOpportunityRepository.GetByOpportunityId
        Dim helper As New SqlHelper("Opportunities")
        ' Only OpportunityData is requested, so column 0 of the first row read below is that XML
        ' text.
        helper.AddQuickSetData("OpportunityData", Nothing, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickWhereData("OpportunityId", ID, SqlHelper.ColumnTypes.SqlInteger)
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(helper.BuildQuickSelectStatmenet())
            ' An id with no matching row yields Nothing rather than an exception.
            If Not SqlHelper.IsDataSetPopulated(ds) Then Return Nothing
            Dim xmlDoc As New XmlDocument()
            ' If the stored text is not well-formed XML, LoadXml throws and no opportunity is
            ' returned.
            xmlDoc.LoadXml(ds.Tables(0).Rows(0)(0).ToString)
            Dim opportunity As New ManagedOpportunity()
            opportunity.RetrieveFromXml(xmlDoc.DocumentElement)
            ' The stored XML was written before the id was known.
            opportunity.OpportunityId = ID
            Return opportunity
        End Using
    End Function
End Class
