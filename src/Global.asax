<%@ Application Inherits="SyraBex.Global" %>
