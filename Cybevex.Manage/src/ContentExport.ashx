<%@ WebHandler Language="C#" Class="Cybevex.Manage.ContentExport" %>
