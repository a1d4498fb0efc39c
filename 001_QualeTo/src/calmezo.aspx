<%@ Page AutoEventWireup="false" Inherits="QualeTo.calmezo" %>
