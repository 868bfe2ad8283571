<%@ Page Language="C#" AutoEventWireup="false" Inherits="SmallLibrary.CheckinPage" %>
