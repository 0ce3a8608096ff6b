<%@ WebHandler Language="C#" Class="Cybevex.Manage.GetImage" %>
