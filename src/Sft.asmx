<%@ WebService Language="VB" CodeBehind="Sft.asmx.vb" Class="Sft_WSDL.Sft" %>
