<%@ Page AutoEventWireup="false" Inherits="ObbeLia.default_project_redirect" %>
