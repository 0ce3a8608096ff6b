<%@ WebHandler Language="C#" Class="Cybevex.Manage.GetSchema" %>
