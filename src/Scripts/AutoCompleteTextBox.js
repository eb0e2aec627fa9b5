// Client half of AdvAutoCompleteTextBox: asks the page for matches as the user types (a callback that
// raises the hidden actbpb box's change on the server), lists the "text;key" answers and fills the box
// and the hidden key with the one picked.
function AutoCompleteTextBox(actbId, actbpbId, hfldId, postBackButtonId, divId, unused, jsId, waitImgId) {
    this.Actb = document.getElementById(actbId);
    this.Actbpb = document.getElementById(actbpbId);
    this.Hfld = document.getElementById(hfldId);
    this.PostBackButtonId = postBackButtonId;
    this.Div = document.getElementById(divId);
    this.WaitImg = document.getElementById(waitImgId);
    this.ListItemClass = '';
    this.ListItemHoverClass = '';
    this.NoSelectionClass = '';
    this.SelectedItemClass = '';
    this.Delay = 250;
    this.Items = [];
    this.Hover = -1;
    this.Timer = null;
    this.Sequence = 0;
    this.Div.style.display = 'none';
    this.Div.style.position = 'absolute';
    this.Div.style.zIndex = 1000;
    var self = this;
    this.Actb.addEventListener('input', function () { self.TextChanged(); });
    this.Actb.addEventListener('keydown', function (e) { self.KeyDown(e); });
    this.Actb.addEventListener('blur', function () { setTimeout(function () { self.Close(); }, 200); });
}

// The box shows SelectedItemClass while a key is set, NoSelectionClass while it is not.
AutoCompleteTextBox.prototype.SetTextBoxCss = function () {
    this.Actb.className = this.Hfld.value.length > 0 ? this.SelectedItemClass : this.NoSelectionClass;
};

AutoCompleteTextBox.prototype.TextChanged = function () {
    var self = this;
    this.Hfld.value = '';
    this.SetTextBoxCss();
    clearTimeout(this.Timer);
    if (this.Actb.value.length === 0) { this.Close(); return; }
    this.Timer = setTimeout(function () { self.Ask(); }, this.Delay);
};

// Posts the form's fields with __EVENTTARGET set to the actbpb box, its value changed from 0, and IsCallBack.
AutoCompleteTextBox.prototype.Ask = function () {
    var self = this, form = this.Actb.form, fields = [], sequence = ++this.Sequence;
    this.Actbpb.value = '1';
    for (var i = 0; i < form.elements.length; i++) {
        var el = form.elements[i], type = (el.type || '').toLowerCase();
        if (!el.name || el.disabled || type === 'submit' || type === 'button' || type === 'image' || type === 'file') continue;
        if ((type === 'checkbox' || type === 'radio') && !el.checked) continue;
        if (el.name === '__EVENTTARGET') { fields.push([el.name, this.Actbpb.name]); continue; }
        if (el.tagName === 'SELECT') {
            for (var o = 0; o < el.options.length; o++) if (el.options[o].selected) fields.push([el.name, el.options[o].value]);
            continue;
        }
        fields.push([el.name, el.value]);
    }
    this.Actbpb.value = '0';
    fields.push(['IsCallBack', '1']);
    var body = fields.map(function (f) { return encodeURIComponent(f[0]) + '=' + encodeURIComponent(f[1]); }).join('&');
    var xhr = new XMLHttpRequest();
    xhr.open('POST', form.getAttribute('action') || location.href, true);
    xhr.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    xhr.onreadystatechange = function () {
        if (xhr.readyState !== 4 || sequence !== self.Sequence) return;
        self.WaitImg.style.display = 'none';
        if (xhr.status === 200 && xhr.statusText !== 'ERROR') self.Show(xhr.responseText); else self.Close();
    };
    this.WaitImg.style.display = '';
    xhr.send(body);
};

// Lists the answer: "No Match", or one "text;key" line per match.
AutoCompleteTextBox.prototype.Show = function (answer) {
    var self = this;
    this.Div.innerHTML = '';
    this.Items = [];
    this.Hover = -1;
    if (answer === 'No Match' || answer.length === 0) {
        var none = document.createElement('div');
        none.className = this.ListItemClass;
        none.textContent = 'No Match';
        this.Div.appendChild(none);
    } else {
        answer.split('\n').forEach(function (line) {
            var cut = line.lastIndexOf(';');
            var item = { text: line.substring(0, cut), key: line.substring(cut + 1), el: document.createElement('div') };
            var index = self.Items.length;
            item.el.className = self.ListItemClass;
            item.el.textContent = item.text;
            item.el.addEventListener('mouseover', function () { self.HoverAt(index); });
            item.el.addEventListener('mousedown', function (e) { e.preventDefault(); self.Pick(index); });
            self.Items.push(item);
            self.Div.appendChild(item.el);
        });
    }
    var box = this.Actb.getBoundingClientRect();
    this.Div.style.left = (box.left + window.pageXOffset) + 'px';
    this.Div.style.top = (box.bottom + window.pageYOffset) + 'px';
    this.Div.style.minWidth = box.width + 'px';
    this.Div.style.display = '';
};

AutoCompleteTextBox.prototype.HoverAt = function (index) {
    if (this.Hover >= 0 && this.Hover < this.Items.length) this.Items[this.Hover].el.className = this.ListItemClass;
    this.Hover = index;
    if (index >= 0) this.Items[index].el.className = this.ListItemHoverClass;
};

AutoCompleteTextBox.prototype.KeyDown = function (e) {
    if (this.Div.style.display === 'none') return;
    if (e.key === 'ArrowDown' && this.Items.length > 0) {
        this.HoverAt((this.Hover + 1) % this.Items.length); e.preventDefault();
    } else if (e.key === 'ArrowUp' && this.Items.length > 0) {
        this.HoverAt(this.Hover <= 0 ? this.Items.length - 1 : this.Hover - 1); e.preventDefault();
    } else if (e.key === 'Enter' && this.Hover >= 0) {
        this.Pick(this.Hover); e.preventDefault();
    } else if (e.key === 'Escape') {
        this.Close(); e.preventDefault();
    }
};

// Puts the picked text in the box and its key in the hidden field; with AutoPostBack, clicks the hidden button.
AutoCompleteTextBox.prototype.Pick = function (index) {
    var item = this.Items[index];
    this.Actb.value = item.text;
    this.Hfld.value = item.key;
    this.SetTextBoxCss();
    this.Close();
    var button = document.getElementById(this.PostBackButtonId);
    if (button) button.click();
};

AutoCompleteTextBox.prototype.Close = function () {
    this.Div.style.display = 'none';
    this.Hover = -1;
};
