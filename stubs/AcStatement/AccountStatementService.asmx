<%@ WebService Language="C#" Class="AcStatementStandIn.AccountStatementService" %>
