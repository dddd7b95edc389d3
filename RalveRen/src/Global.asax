<%@ Application Language="C#" Inherits="RalveRen.Global" %>
