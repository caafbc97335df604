<%@ WebService Class="eScriptRun.data_access" %>
