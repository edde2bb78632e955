<%@ Application Inherits="Project04.Global" %>
