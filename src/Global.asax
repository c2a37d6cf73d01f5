<%@ Application Inherits="SimpleSend.Global" %>
