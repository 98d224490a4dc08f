<%@ WebService Language="VB" CodeBehind="Service1.asmx.vb" Class="ContaCynebexWebService.Service1" %>
