<%@ Page Language="C#" AutoEventWireup="false" Inherits="Cybevex.Manage.ResultsCSV" %>
