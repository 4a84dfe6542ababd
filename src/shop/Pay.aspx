<%@ Page %>
Pay page, secure by its file name.
