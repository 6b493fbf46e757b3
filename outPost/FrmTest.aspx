<%@ Page Language="C#" AutoEventWireup="false" Inherits="outPost.FrmTest" %>
