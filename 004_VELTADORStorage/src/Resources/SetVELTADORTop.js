var veltador = window;
try { while (veltador.parent && veltador.parent !== veltador && veltador.name !== 'itdtop') { veltador = veltador.parent; } } catch (e) { }
