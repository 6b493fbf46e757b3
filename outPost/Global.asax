<%@ Application Language="C#" Inherits="outPost.Global" %>
