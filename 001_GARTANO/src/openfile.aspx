<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="open.aspx.vb" Inherits="GARTANO.openfile" %>
