<%@ WebService Language="VB" Class="AldeRix.DORMELIAWebProcess" %>
