<%@ Application Inherits="obsaTro.Global_asax" %>
