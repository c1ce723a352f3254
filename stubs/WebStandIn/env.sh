# Web stand-in: where setup.sh keeps the certificate the stand-in ends TLS with.
export WEBSTANDIN_HOME="${WEBSTANDIN_HOME:-$HOME/.webstandin}"
export WEBSTANDIN_PFX="$WEBSTANDIN_HOME/server.pfx"
