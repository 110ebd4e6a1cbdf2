<%@ Page Language="C#" Inherits="licensing_cisco_license" %>
