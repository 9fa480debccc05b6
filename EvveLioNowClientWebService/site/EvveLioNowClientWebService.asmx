<%@ WebService Language="C#" Class="EvveLioNowClientWebService.EvveLioNowClientWebService" %>
