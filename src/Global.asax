<%@ Application Inherits="dorverex.Global" %>
