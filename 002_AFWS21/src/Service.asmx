<%@ WebService Language="VB" Class="AFWS21.Service" %>
