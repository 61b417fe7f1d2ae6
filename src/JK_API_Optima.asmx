<%@ WebService Language="VB" CodeBehind="JK_API_Optima.asmx.vb" Class="JK_API_Optima.JK_API_Optima" %>
