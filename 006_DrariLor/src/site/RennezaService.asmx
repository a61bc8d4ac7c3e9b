<%@ WebService Language="C#" Class="DrariLor.RennezaService" %>
