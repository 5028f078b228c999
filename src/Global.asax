<%@ Application Inherits="welrelin.Global" %>
