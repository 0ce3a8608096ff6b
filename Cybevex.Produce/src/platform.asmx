<%@ WebService Language="C#" Class="Cybevex.Produce.platform" %>
