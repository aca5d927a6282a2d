// Host scripts the library's controls call: on-load alerts, callback targets and the popup frame.
var onLoadAlerts = [];
function addOnLoadAlert(msg) {
    onLoadAlerts.push(msg);
}
window.addEventListener('load', function () {
    for (var i = 0; i < onLoadAlerts.length; i++) alert(onLoadAlerts[i]);
});
function escapeHTML(s) {
    return String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;');
}
function populateCombo(combo, values) {
    combo.options.length = 0;
    for (var i = 0; i < values.length; i++) combo.options[combo.options.length] = new Option(values[i], values[i]);
}
var popupField = null, popupValue = null;
function showPopup(fieldId, valueId, url, height, width, leftTop, rightBottom) {
    popupField = fieldId; popupValue = valueId;
    var f = document.getElementById('popupFrame');
    if (!f) {
        f = document.createElement('iframe');
        f.id = 'popupFrame';
        f.style.position = 'absolute';
        document.body.appendChild(f);
    }
    var field = document.getElementById(fieldId);
    var r = field.getBoundingClientRect();
    f.style.left = (r.left + window.scrollX) + 'px';
    f.style.top = (r.bottom + window.scrollY) + 'px';
    f.style.height = (height || 300) + 'px';
    f.style.width = (width || 400) + 'px';
    f.style.borderLeft = f.style.borderTop = leftTop || '2px solid #d0d0f0';
    f.style.borderRight = f.style.borderBottom = rightBottom || '2px solid #7070a0';
    f.style.display = 'block';
    f.src = url;
}
function closePopup(doc) {
    var f = document.getElementById('popupFrame');
    if (f) f.style.display = 'none';
}
function setFieldData(doc, text, value) {
    var field = document.getElementById(popupField), hidden = document.getElementById(popupValue);
    field.value = text;
    hidden.value = value;
    closePopup(doc);
    if (field.onchange) field.onchange();
}
