<%@ Application Language="C#" Inherits="Cybevex.Manage.Global_asax" %>
