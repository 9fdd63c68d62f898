<%@ Application Inherits="WebTestSecurite.Global" %>
