// Shared by the pages: small helpers over the server's GET and POST routes.
function $(id) { return document.getElementById(id); }
function parse(t) { try { return JSON.parse(t); } catch (e) { return t; } }
function get(url) { return fetch(url).then(r => r.text()).then(parse); }
function post(url, body) {
  const json = body !== undefined && !(body instanceof Blob);
  return fetch(url, { method: 'POST', headers: json ? { 'Content-Type': 'application/json' } : {}, body: json ? JSON.stringify(body) : body })
    .then(r => r.text()).then(parse);
}
function show(t) { $('status').textContent = typeof t === 'string' ? t : JSON.stringify(t); return t; }
// One row per record with the given columns, plus a button per action (label -> function(record)).
function table(el, rows, cols, actions) {
  el.innerHTML = '<tr>' + cols.map(c => '<th>' + c + '</th>').join('') + '</tr>';
  (Array.isArray(rows) ? rows : []).forEach(r => {
    const tr = el.insertRow();
    cols.forEach(c => tr.insertCell().textContent = r[c]);
    Object.keys(actions || {}).forEach(a => {
      const b = document.createElement('button');
      b.textContent = a; b.type = 'button'; b.onclick = () => actions[a](r);
      tr.insertCell().appendChild(b);
    });
  });
}
// The named fields of a form as an object (checkboxes as booleans, number fields as numbers).
function vals(form) {
  const o = {};
  Array.from(form.elements).filter(e => e.name).forEach(e => {
    o[e.name] = e.type === 'checkbox' ? e.checked : e.type === 'number' ? Number(e.value) : e.value;
  });
  return o;
}
function fill(form, o) {
  Array.from(form.elements).filter(e => e.name && e.name in o).forEach(e => {
    if (e.type === 'checkbox') e.checked = !!o[e.name]; else e.value = o[e.name];
  });
}
// Plays a source as MP3 (/src for Livewire sources, /soundcard for local ones); shows the server's answer when it refuses.
function play(audio, status, source) {
  const route = source.sourcetype === 'soundcard' ? '/soundcard' : '/src';
  const src = source.sourcetype === 'soundcard' ? source.sourcenumber : source.mcastnumber;
  const url = route + '?src=' + encodeURIComponent(src) + '&guid=' + Math.random().toString(36).slice(2) + '&bitrate=128';
  status.textContent = source.name;
  audio.onerror = () => fetch(url).then(r => r.text()).then(t => status.textContent = source.name + ': ' + t);
  audio.src = url;
  audio.play().catch(() => {});
}
// Language strings from /loadLanguage for every element with data-i18n (the server fills the logout text itself).
document.addEventListener('DOMContentLoaded', () => get('/loadLanguage').then(lang => {
  document.querySelectorAll('[data-i18n]').forEach(e => {
    if (e.id !== 'logout_text' && lang[e.dataset.i18n]) e.textContent = lang[e.dataset.i18n];
  });
}));
