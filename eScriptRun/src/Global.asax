<%@ Application Inherits="eScriptRun.Global_asax" %>
