<%@ WebService Language="vb" Class="dorverex.Dakapo" %>
