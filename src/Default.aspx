<%@ Page AutoEventWireup="false" Inherits="TSAClient._Default" %>
