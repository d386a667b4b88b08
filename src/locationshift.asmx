<%@ WebService Class="SyraBex.wsLocationShift" %>
