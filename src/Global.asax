<%@ Application Language="C#" Inherits="Achievements.Global_asax" %>
