<%@ WebService Language="C#" Class="BRAVOVIA.WebServiceDongBo.DongBoService" %>
