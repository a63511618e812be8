<%@ WebService Class="TestWS" %>
