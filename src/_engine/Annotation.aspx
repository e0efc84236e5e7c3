<%@ Page AutoEventWireup="false" Inherits="ObbeLia.Annotation" %>
<div id="divAnnotationWindow" runat="server" class="AnnotationWindow" style="display:none">
    <canvas id="cnvAnnotation"></canvas>
</div>
<span id="annotationscript" runat="server"></span>
