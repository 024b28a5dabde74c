<%@ Application Language="vb" Codebehind="Global.asax.vb" Inherits="DalreTra.Global" %>
