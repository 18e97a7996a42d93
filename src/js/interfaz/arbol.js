// Solo deja escribir digitos y el separador decimal de la pagina (teclas sin caracter pasan)
function pulsaNumero(e, id, negativo, entero, separador) {
    e = e || window.event;
    var c = e.charCode !== undefined ? e.charCode : e.keyCode;
    if (!c) return true;
    c = String.fromCharCode(c);
    return (c >= '0' && c <= '9') || c == separador;
}

// Numero de una caja por su id (vacia o invalida = 0)
function valorCaja(id) {
    var o = document.getElementById(id), v = o ? parseFloat(o.value) : 0;
    return isNaN(v) ? 0 : v;
}

// Quita el ruido de coma flotante (15 cifras, como Double.ToString de .NET)
function redondear15(v) {
    return parseFloat(v.toPrecision(15));
}

// Muestra en la etiqueta de la fila lo que falta por repartir ('%' o '$')
function CalcularDifQuienPaga(cliente, proveedor, otro, diferencia, tipo, total) {
    var suma = valorCaja(cliente) + valorCaja(proveedor) + valorCaja(otro), texto;
    if (tipo == '%') texto = Math.round(redondear15(100 - suma) * 10) / 10 + ' %';
    else texto = ' $  ' + redondear15(valorCaja(total) - suma);
    document.getElementById(diferencia).innerHTML = texto;
}

// Cantidad de salarios minimos x salario minimo va a la caja de valor de la columna
function SalarioMinimo(cliente, proveedor, otro, diferencia, tipo, total, salario, cantidad, columna) {
    var caja = document.getElementById(columna == 'cli' ? cliente : columna == 'pro' ? proveedor : otro);
    if (caja) caja.value = redondear15(valorCaja(cantidad) * valorCaja(salario));
    CalcularDifQuienPaga(cliente, proveedor, otro, diferencia, tipo, total);
}

// Habilita/inhabilita las cajas de la categoria segun su check (0 porcentaje, 1 valor)
function s_habilitarTXT(check, item, fila, filas, porcentajeOValor) {
    var activo = document.getElementById(check).checked, i, j, o,
        columnas = ['cliente', 'proveedor', 'otro'],
        sufijos = porcentajeOValor == 1 ? ['Valor', 'Salariominimo'] : [''];
    for (i = 0; i < columnas.length; i++) {
        for (j = 0; j < sufijos.length; j++) {
            o = document.getElementById(fila + '_txt_' + columnas[i] + sufijos[j]);
            if (o) o.disabled = !activo;
        }
    }
}
