<%@ WebService Language="VB" Class="TestWS" %>
