<%@ Page Language="C#" AutoEventWireup="false" Inherits="fcportable_asp.fcp_sql_access" %>
