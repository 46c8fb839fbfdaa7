<%@ WebService Language="C#" Class="SSDBConnectionStandIn.SSDBConnection" %>
