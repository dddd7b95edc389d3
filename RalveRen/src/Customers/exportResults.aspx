<%@ Page Language="C#" AutoEventWireup="false" Inherits="RalveRen.ExportResults" %>
