<%@ Application Language="C#" Inherits="fcportable_asp.Global_asax" %>
