<%@ WebService Language="C#" Class="Cybevex.Manage.AdminService" %>
