<%@ WebService Language="C#" Class="DrariLor.RennezaDaoService" %>
