<%@ WebService Class="SyraBex.wsLocationRoster" %>
