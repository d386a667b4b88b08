<%@ Page AutoEventWireup="false" Inherits="SyraBex.Get_EventImage" %>
