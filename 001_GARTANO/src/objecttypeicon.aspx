<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="objecttypeicon.aspx.vb" Inherits="GARTANO.objecttypeicon" %>
