<%@ WebService Language="C#" Class="Cybevex.Manage.SyncService" %>
