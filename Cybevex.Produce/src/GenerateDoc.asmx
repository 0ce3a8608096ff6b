<%@ WebService Language="C#" Class="Cybevex.Produce.GenerateDoc" %>
