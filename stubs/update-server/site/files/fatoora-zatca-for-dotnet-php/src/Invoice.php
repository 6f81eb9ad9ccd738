<?php
class Invoice {}
