<%@ WebHandler Class="Example.MenuHandler" %>
