<%@ Page AutoEventWireup="false" Inherits="WebTestSecurite.adduser" %>
