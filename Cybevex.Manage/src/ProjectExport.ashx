<%@ WebHandler Language="C#" Class="Cybevex.Manage.ProjectExport" %>
