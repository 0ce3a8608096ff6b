<%@ WebHandler Language="C#" Class="Cybevex.Manage.UserExport" %>
