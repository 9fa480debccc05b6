<%@ WebService Language="VB" Class="EvveLioWebService" %>
