<%@ WebService Class="eScriptRun.setup" %>
