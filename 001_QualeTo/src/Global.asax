<%@ Application Inherits="QualeTo.Global_asax" %>
