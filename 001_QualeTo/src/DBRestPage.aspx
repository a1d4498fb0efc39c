<%@ Page AutoEventWireup="false" Inherits="QualeTo.DBRestPage" %>
