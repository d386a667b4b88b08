<%@ WebService Class="EmployeeDataService.EmployeeData" %>
