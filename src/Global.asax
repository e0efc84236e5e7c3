<%@ Application Inherits="ObbeLia.Global_asax" %>
