<%@ WebService Language="C#" Class="AcStatementStandIn.AccountStatementService" %>
<%-- Stand-in for the account-statement SOAP service: see AccountStatementService.vb. --%>
