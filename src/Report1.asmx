<%@ WebService Class="SyraBex.Report1" %>
