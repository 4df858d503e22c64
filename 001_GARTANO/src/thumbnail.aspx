<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="thumbnail.aspx.vb" Inherits="GARTANO.thumbnail" %>
