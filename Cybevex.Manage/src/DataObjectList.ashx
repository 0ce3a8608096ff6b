<%@ WebHandler Language="C#" Class="Cybevex.Manage.DataObjectList" %>
