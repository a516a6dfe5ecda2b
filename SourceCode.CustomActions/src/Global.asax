<%@ Application Codebehind="Global.asax.cs" Inherits="SourceCode.CustomActions.Global" %>
