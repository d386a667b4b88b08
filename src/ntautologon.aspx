<%@ Page AutoEventWireup="false" Inherits="SyraBex.ntautologon" %>
