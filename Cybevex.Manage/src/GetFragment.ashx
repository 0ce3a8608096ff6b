<%@ WebHandler Language="C#" Class="Cybevex.Manage.GetFragment" %>
