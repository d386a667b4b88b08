<%@ WebService Class="SyraBex.wsStaffMember" %>
