<%@ WebService Language="C#" Class="opcxml.OpcXmlDaServer" %>
