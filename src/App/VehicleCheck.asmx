<%@ WebService Language="VB" Class="VehicleCheck" %>
