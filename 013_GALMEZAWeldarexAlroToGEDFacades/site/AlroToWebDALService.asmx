<%@ WebService Language="VB" CodeBehind="AlroToWebDALService.asmx.vb" Class="GALMEZA.Weldarex.AlroTo.GED.Facades.AlroToWebDALService" %>
