<%@ Application Language="C#" Inherits="OBRIVIA.Global_asax" %>
