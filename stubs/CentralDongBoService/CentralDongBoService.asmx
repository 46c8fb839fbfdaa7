<%@ WebService Language="VB" Class="CentralDongBoService.DongBoService" %>
