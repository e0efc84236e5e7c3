<%@ Page AutoEventWireup="false" Inherits="ObbeLia.AjaxAction" ValidateRequest="false" %>
