<%@ Application Codebehind="Global.asax.vb" Inherits="GARTANO.Global" Language="vb" %>
