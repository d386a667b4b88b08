<%@ WebService Class="ErrorLogService.wsErrorLog" %>
