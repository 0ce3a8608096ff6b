<%@ WebService Language="C#" Class="Cybevex.Manage.AuthenticationService" %>
