<%@ Application Language="C#" Inherits="BRAVOVIA.WebServiceDongBo.Global" %>
