/* Stand-in da MP2032.DLL do fabricante da impressora (um driver, que aqui não há).
   Só as funções que o gerenciador chama: abre a porta pelo nome como um arquivo na pasta de
   trabalho, acrescentado, como o stand-in PortaIO, e escreve nele os bytes recebidos. */
#include <stdio.h>
#include <string.h>

static FILE *porta;

static int escreve(const char *dados, int tamanho)
{
    if (!porta)
        return 0;
    fwrite(dados, 1, tamanho, porta);
    fflush(porta);
    return 1;
}

int IniciaPorta(const char *nome)
{
    if (porta)
        fclose(porta);
    porta = fopen(nome, "ab");
    return porta ? 1 : 0;
}

int FechaPorta(void)
{
    if (porta)
        fclose(porta);
    porta = NULL;
    return 1;
}

int FormataTX(const char *texto, int tipo_letra, int italico, int sublinhado, int expandido, int enfatizado)
{
    return escreve(texto, strlen(texto));
}

int ComandoTX(const char *texto, int tamanho)
{
    return escreve(texto, tamanho);
}

/* Corte do papel: ESC i (total) no modo 0, ESC m (parcial) nos outros. */
int AcionaGuilhotina(int modo)
{
    escreve(modo == 0 ? "\x1bi" : "\x1bm", 2);
    return 1;
}

int HabilitaEsperaImpressao(int flag)
{
    return 1;
}

int ConfiguraModeloImpressora(int modelo)
{
    return 1;
}
