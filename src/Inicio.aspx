<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inicio" %>
