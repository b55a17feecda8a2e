''' <summary>
''' Holds shared constants for the supervisor desktop: a zeroed "00:00" time text, a 1000 refresh
''' interval for users, and two column indexes (6 and 7) for the important and observation marks. It
''' also names image files for the free and busy microphone and for a default user picture. Most
''' entries are XPS file names for help documents that explain recordings, searches, playback,
''' operator groups, operators, contacts, channel users, reports, the call monitor and statistics.
''' All members are compile-time constants, so code that uses them gets the values at build time.
''' </summary>
Public Class ConstantesSupervisorDestkop

  Public Const TEMPO_ZERADO As String = "00:00"
  Public Const TEMPO_ATUALIZAR_USERS As Integer = 1000

  Public Const COLUNA_MARCAR_IMPORTANTE As Integer = 6
  Public Const COLUNA_MARCAR_OBS As Integer = 7

  Public Const IMAGEM_MIC_LIVRE As String = "mic_livre.png"
  Public Const IMAGEM_MIC_OCUPADO As String = "mic_ocupado.png"
  Public Const IMAGEM_PADRAO_USUARIO As String = "user_default.jpg"

  Public Const O_QUE_EH_GRV_RECEBIDA As String = "O_que_eh_gravacao_recebida.xps"
  Public Const O_QUE_EH_GRV_EFETUADA As String = "O_que_eh_gravacao_efetuada.xps"
  Public Const O_QUE_EH_GRV_N_ATENDIDA As String = "O_que_eh_gravacao_nao_atendida.xps"
  Public Const O_QUE_EH_GRV_SEM_IDENT As String = "O_que_eh_gravacao_sem_identificacao.xps"
  Public Const COMO_MARCAR_IMPORTANTE As String = "como_marcar_como_importante.xps"
  Public Const COMO_ADD_OBS As String = "como_add_obs.xps"
  Public Const COMO_PESQUISAR_TODAS As String = "como_pesquisar_todas_gravacoes.xps"
  Public Const COMO_PESQUISAR_RECEBIDAS As String = "como_pesquisar_gravacoes_recebidas.xps"
  Public Const COMO_PESQUISAR_EFETUADAS As String = "como_pesquisar_gravacoes_efetuadas.xps"
  Public Const COMO_PESQUISAR_NAO_ATENDIDAS As String = "como_pesquisar_gravacoes_nao_atendidas.xps"
  Public Const COMO_PESQUISAR_SEM_IDENT As String = "como_pesquisar_gravacoes_sem_identificacao.xps"

  Public Const COMO_PESQUISAR_IMPORTANTE As String = "como_pesquisar_gravacoes_marcadas_importante.xps"
  Public Const COMO_PESQUISAR_OBS As String = "como_pesquisar_gravacoes_obs.xps"
  Public Const COMO_PESQUISAR_TELEFONE As String = "como_pesquisar_gravacoes_telefone.xps"
  Public Const COMO_PESQUISAR_CONTATO As String = "como_pesquisar_gravacoes_contatos.xps"
  Public Const COMO_PESQUISAR_CANAL As String = "como_pesquisar_gravacoes_canal.xps"
  Public Const COMO_PESQUISAR_DATA As String = "como_pesquisar_gravacoes_entre_datas.xps"

  Public Const COMO_OUVIR_GRAVACAO As String = "como_ouvir_gravacao.xps"
  Public Const COMO_OUVIR_VARIAS_GRAVACOES As String = "como_ouvir_varias_gravacoes.xps"
  Public Const COMO_SALVAR_GRV As String = "como_salvar_gravacao.xps"

  Public Const O_QUE_EH_GRUPO_OP As String = "o_que_eh_grupo_operador.xps"
  Public Const COMO_CADASTRAR_GRUPO_OP As String = "como_cadastrar_grupo_operadores.xps"
  Public Const COMO_EXCLUIR_GRUPO_OP As String = "como_remover_grupo_operadores.xps"

  Public Const O_QUE_EH_OPERADOR As String = "o_que_sao_operadores.xps"
  Public Const COMO_CADASTRAR_OP As String = "como_cadastrar_operador.xps"
  Public Const COMO_EXCLUIR_OP As String = "como_excluir_operador.xps"

  Public Const COMO_CADASTRAR_CONTATO As String = "como_cadastrar_contato.xps"
  Public Const COMO_EXCLUIR_CONTATO As String = "como_remover_contato.xps"

  Public Const O_QUE_EH_USUARIO_CANAL As String = "o_que_eh_usuario_canal.xps"
  Public Const COMO_CADASTRAR_USUARIO_CANAL As String = "como_cadastrar_usuario_canal.xps"
  Public Const COMO_REMOVER_USUARIO_CANAL As String = "como_remover_usuario_canal.xps"
  Public Const COMO_ALTERAR_FOTO_USUARIO_CANAL As String = "como_alterar_foto_usuario_canal.xps"

  Public Const COMO_GERAR_RELATORIO As String = "como_emitir_relatorio.xps"
  Public Const COMO_EXPORTAR_RELATORIO_PDF As String = "como_exportar_relatorio_pdf.xps"

  Public Const O_QUE_EH_MONITOR As String = "o_que_eh_monitor_ligacoes.xps"
  Public Const O_QUE_EH_ESTATISTICAS As String = "o_que_sao_estatisticas_do_usuario.xps"
  Public Const COMO_OUVIR_TEMPO_REAL As String = "como_ouvir_tempo_real.xps"

End Class
