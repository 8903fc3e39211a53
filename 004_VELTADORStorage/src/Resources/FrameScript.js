function veltadorFrame(name) { var f = window.frames[name]; return f ? f : null; }
function veltadorNavigate(name, url) { var f = veltadorFrame(name); if (f) { f.location.href = url; } else { window.location.href = url; } }
