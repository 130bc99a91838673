<%@ WebService Language="VB" Class="CTWebSvc.CTWebSvc" %>
