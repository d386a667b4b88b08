<%@ WebService Class="SyraBex.wsRosterValidation" %>
